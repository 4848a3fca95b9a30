' Drives the parameter collection for a multi-year sale comparison and then hands everything to
' the report routine. A sequence of SK_FrmCusparty pickers gathers, in order: the earlier-year
' databases, the date range, the grouping and party choices, and optionally the groups and
' salespersons. Each picker ends with a cancel check. On cancel, SK_CloseMultiYearConns closes
' whatever connections exist and the function returns Nothing. The collected values are pushed as
' a new DispRecord row and passed unchanged to SK_MultipleYearSaleReportHqrParty_090210.
' Class-level cdt1, cdt2 and retval11 are shared with other members.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex
	
	'**************************************************************************************
	'*  PROGRAM NAME        : SK_MultipleYearSaleReportHqrParty_090210_main                    *
	'*  DESCRIPTION         : STOCK AND SALES MANAGEMENT PACKAGE                          *
	'**************************************************************************************
	''' <summary>
	''' Asks for the databases, date range, grouping and parties, then runs the multi-year sale
	''' comparison. Returns retval11 holding the new DispStack under key "1" and DispRecord under
	''' key "2", so the caller receives the updated stack depth.
	''' </summary>
	Public Function SK_MultipleYearSaleReportHqrParty_090210_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "") As Object
		' Any failing statement is skipped silently, so a later step can run with an unopened
		' connection or an empty value instead of stopping.
		On Error Resume Next
		Dim Scjk As Object
		Dim rp As New clsPmsErrorLog
		Dim cn As ADODB.Connection
		cn = New ADODB.Connection
		cn.Open(constring)
		myform.mshflexgrid1.Clear()
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		myform.Label3.Text = ""
		myform.Text = ""
		Dim sql As String
		Dim VarDate1 As String
		Dim VarDate2 As String
		Dim VARHWC As String
		Dim VARCON As String
		Dim varOrg As String
		Dim varFY As String
		Dim varCF As String
		Dim VarWidth As String
		Dim varprtl As String
		Dim VarVisible As String
		Dim VarPartynoguID As String
		Dim varFilepath As String
		Dim varGroupBy As String
		Dim rs As ADODB.Recordset
		Dim cmdr As String
		Dim j As Integer
		Dim totno As Integer
		Dim ArrFromDate() As Date
		Dim ArrToDate() As Date
		Dim cs() As ADODB.Connection
		Dim ClaimType As Integer
		Dim varPrSare As String
		Dim DF1 As String
		Dim DT1 As String
		Dim VarPno As String
		Dim VarPno1 As String
		Dim varpname As String
		Dim headingg As String
		Dim rptfrom As String
		Dim tpcl1 As Integer
		Dim tpcl4 As Integer
		Dim tpcl5 As Integer
		Dim tpcl7 As Integer
		Dim tpcl9 As Integer
		Dim tpcl11 As Integer
		Dim tpcl12 As Integer
		Dim cddt As Date
		Dim frmCurrent As Object = myform
		preMultiYear(constring, D_pwd, WArea1)
		Dim arrs As ADODB.Recordset = New ADODB.Recordset
		arrs = Nothing
		arrs = New ADODB.Recordset
		' The current company's year range becomes slot 0 of the year arrays, ahead of any years
		' chosen below.
		arrs.Open("Select * From Company", cn, ADODB.CursorTypeEnum.adOpenStatic)
		DF1 = Format(arrs.Fields("yearfrom").Value, "dd/MM/yyyy")
		DT1 = Format(arrs.Fields("yearto").Value, "dd/MM/yyyy")
		If Not IsNothing(arrs) Then
			If arrs.State = 1 Then
				arrs.Close()
			End If
			arrs = Nothing
		End If
		varOrg = "ORGANISATION INFO,FROM YEAR,TO YEAR,FYEAR,CONSTR"
		varprtl = "3000,1500,1500,1,1"
		VarVisible = "1,1,1,1,1"
		sql = "SELECT dstring,pno,barcodepno,mfg,packing FROM temp333"
		rptfrom = "Select Invoice Type Report"
		' The first picker lists temp333. The code below reads column 1 as the tick value, columns
		' 3 and 4 as the year's dates and column 6 as its connection string.
		SK_LoadCusparty((sql), 0, varOrg, varprtl, VarVisible, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, (rptfrom), "", "", False)
		' A ticked reject box means the user cancelled. The function exits without setting a
		' result, so the caller gets Nothing.
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			SK_CloseMultiYearConns(cn, cs)
			Exit Function
		End If
		' One row means only the header row remains, so nothing can be chosen.
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
			SK_CloseMultiYearConns(cn, cs)
			Exit Function
		End If

		' Rows of 1 already exited above, so the Else branch runs only when the grid has no rows
		' at all.
		If SK_FrmCusparty.MSHFlexGrid1.Rows > 1 Then
			If Not IsDBNull(cs) And Not IsNothing(cs) Then
				For Scjk = LBound(cs) To UBound(cs)
					cs(Scjk).Close()
				Next
			End If
			' Only rows whose column 1 is a positive number count. For example, 4 year rows with 2
			' ticked give totno = 2.
			For Scjk = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Scjk, 1)) > 0 Then
					totno = totno + 1
				End If
			Next
			' ReDim to totno gives totno + 1 slots: slot 0 for the current company and slots
			' 1..totno for the ticked years, so cs, ArrFromDate and ArrToDate stay index-aligned.
			ReDim cs(totno)
			ReDim ArrFromDate(totno)
			ReDim ArrToDate(totno)
			cs(0) = New ADODB.Connection
			cs(0).Open(constring)
			ArrFromDate(0) = CDate(DF1)
			ArrToDate(0) = CDate(DT1)
			' j advances only on ticked rows, so the chosen years fill slots 1, 2, … with no gaps
			' even when unticked rows lie between them.
			j = 1
			For Scjk = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Scjk, 1)) > 0 Then
					varFilepath = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Scjk, 6)
					cs(j) = New ADODB.Connection
					cs(j).Open(varFilepath)
					ArrFromDate(j) = CDate(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Scjk, 3))
					ArrToDate(j) = CDate(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Scjk, 4))
					j = j + 1
				End If
			Next
		Else
			ReDim ArrFromDate(0)
			ReDim ArrToDate(0)
			ReDim cs(0)
			cs(0) = New ADODB.Connection
			cs(0).Open(constring)
			ArrFromDate(0) = CDate(DF1)
			ArrToDate(0) = CDate(DT1)
		End If
		' DF1 and DT1 have served as dates and are reused below as picker width and visibility
		' strings.
		DF1 = ""
		DT1 = ""
		SK_FrmCusparty.Close()
		' cdt1 and cdt2 are class-level, so the date dialog and the report can see them.
		cdt1 = cddt1
		cdt2 = cddt2
		If UseReportDateUniv = False Then
			rs = New ADODB.Recordset
			sql = "SELECT yearfrom, yearto,prefix From company"
			rs.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)
			' A Date parameter left unset equals midnight of the default date. In that case the
			' company's yearfrom and yearto are used instead.
			If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
				cdt1 = rs.Fields("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = rs.Fields("yearto").Value
				cdt1.AddDays(1)
				cddt = rs.Fields("yearfrom").Value
				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If

			rs.Close()
			' A dialog result of 5 is handled as cancel.
			If SK_CallDateDialog(constring, 0) = 5 Then
				SK_CloseMultiYearConns(cn, cs)
				Exit Function
			End If
		Else
			If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
				If SK_CallDateDialog(constring, 0) = 5 Then
					SK_CloseMultiYearConns(cn, cs)
					Exit Function
				End If
			End If
		End If
		' Month-first strings are kept alongside cdt1 and cdt2 and passed to the report as
		' separate arguments.
		VarDate1 = Format(cdt1, "MM/dd/yyyy")
		VarDate2 = Format(cdt2, "MM/dd/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2
		varOrg = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
		varprtl = "SELECT"
		VarWidth = "3000"
		VarVisible = "1"
		VARCON = "Select Districtname From District Order By Districtname"
		VARHWC = "HQtr"
		varCF = "3500"
		varFY = "1"
		varGroupBy = "|SL|GROUP BY HQtr,GROUP BY GROUP,GROUP BY SALESPERSON"
		varpname = "SELECT"
		headingg = "3000"
		varPrSare = "1"
		varFilepath = "|SL|MONTHLY BREAK UP,ONLY HQtr SUMMARY"
		cmdr = "SELECT"
		DF1 = "3000"
		DT1 = "1"
		rptfrom = "Select Invoice Type HQtr / Group Wise"
		' The second picker is configured through several option lists: distribution/transfer-out,
		' districts as HQtr, the three GROUP BY choices, and the monthly break-up versus
		' HQtr-summary choice. Its grids are read below.
		SK_LoadCusparty((varOrg), 1, varprtl, VarWidth, VarVisible, 1, cn, 0, "", "", VARCON, 0, (VARHWC), varCF, (varFY), 1, (cn), varGroupBy, 1, (varpname), headingg, (varPrSare), 2, Nothing, varFilepath, 1, (cmdr), DF1, (DT1), 2, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, (rptfrom), "", "", False)
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			SK_CloseMultiYearConns(cn, cs)
			Exit Function
		End If
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
			SK_CloseMultiYearConns(cn, cs)
			Exit Function
		End If

		' With Option Strict Off, the cell text is compared numerically, so a cell holding "1"
		' counts as ticked. Rows 1–3 are read in the same order as the GROUP BY labels listed
		' above.
		If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
			tpcl1 = 1
		Else
			tpcl1 = 0
		End If
		If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
			tpcl7 = 1
		Else
			tpcl7 = 0
		End If
		If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
			tpcl9 = 1
		Else
			tpcl9 = 0
		End If
		If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
			tpcl4 = 1
		Else
			tpcl4 = 0
		End If
		If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
			tpcl5 = 1
		Else
			tpcl5 = 0
		End If
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
		' Order decides the heading. For example, tpcl1 = 1 with tpcl5 = 1 skips the first branch
		' and lands on "HQtr Wise Multi-Year". tpcl7 = 1 with tpcl5 = 0 falls through to "Party
		' Wise". Month names come from cdt1 and cdt2 in upper case, e.g. "APRIL To MARCH".
		If Val(tpcl1) > 0 And Val(tpcl5) = 0 Then
			headingg = "|| [HQtr Wise] Party Wise Multi-Year Sale Comparison ||"
			rptfrom = "[HQtr Wise] Party Wise Multi-Year Sale Comparison Report From : " & UCase(Format(cdt1, "MMMM")) & " To " & UCase(Format(cdt2, "MMMM"))
		ElseIf Val(tpcl7) = 1 And Val(tpcl5) = 1 Then
			headingg = "|| [Group Wise] Party Wise Multi-Year Sale Comparison ||"
			rptfrom = "[Group Wise] Party Wise Multi-Year Sale Comparison Report From : " & UCase(Format(cdt1, "MMMM")) & " To " & UCase(Format(cdt2, "MMMM"))
		ElseIf Val(tpcl9) = 1 And Val(tpcl5) = 1 Then
			headingg = "|| SalesPerson Wise/Party Wise Multi-Year Sale Comparison ||"
			rptfrom = "SalesPerson Wise/Party Wise Multi-Year Sale Comparison Report From : " & UCase(Format(cdt1, "MMMM")) & " To " & UCase(Format(cdt2, "MMMM"))
		ElseIf Val(tpcl5) > 0 Then
			headingg = "|| HQtr Wise Multi-Year Sale Comparison ||"
			rptfrom = "HQtr Wise Multi-Year Sale Comparison Report From : " & UCase(Format(cdt1, "MMMM")) & " To " & UCase(Format(cdt2, "MMMM"))
		Else
			headingg = "|| Party Wise Multi-Year Sale Comparison ||"
			rptfrom = "Party Wise Multi-Year Sale Comparison Report From : " & UCase(Format(cdt1, "MMMM")) & " To " & UCase(Format(cdt2, "MMMM"))
		End If
		' Rows 1 and 2 of grid 1 map as follows: only row 1 ticked gives 1, only row 2 gives 2,
		' and both or neither give 3.
		If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
			If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
				ClaimType = 3
			Else
				ClaimType = 1
			End If
		Else
			If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
				ClaimType = 2
			Else
				ClaimType = 3
			End If
		End If
		' Builds a quoted, comma-separated list from column 2 of the ticked rows, e.g. 'P1','P7'.
		' It stays empty when nothing is ticked.
		For Scjk = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
			If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Scjk, 1) = 1 Then
				If VarPartynoguID = "" Then
					VarPartynoguID = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Scjk, 2) & "'"
				Else
					VarPartynoguID = VarPartynoguID & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Scjk, 2) & "'"
				End If
			End If
		Next
		SK_FrmCusparty.Close()
		' The group picker appears only when grouping by group was chosen. Otherwise VarPno stays
		' empty.
		If Val(tpcl7) = 1 Then
			sql = "Select distinct product.groupname from product order by groupname"
			VARHWC = "GROUP NAME "
			varCF = "3500"
			varFY = "1"
			rptfrom = "Select Group Wise Report"
			SK_LoadCusparty((sql), 0, VARHWC, varCF, varFY, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, (rptfrom), "", "", False)
			If SK_FrmCusparty.cbCheckReject.Checked = True Then
				SK_CloseMultiYearConns(cn, cs)
				Exit Function
			End If
			If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
				SK_CloseMultiYearConns(cn, cs)
				Exit Function
			End If

			For Scjk = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Scjk, 1) = 1 Then
					If VarPno = "" Then
						VarPno = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Scjk, 2) & "'"
					Else
						VarPno = VarPno & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Scjk, 2) & "'"
					End If
				End If
			Next
		End If
		SK_FrmCusparty.Close()
		' Salespersons are taken from parties with accounttype 30. Their names fill VarPno1 in the
		' same quoted-list form.
		If Val(tpcl9) = 1 Then
			sql = "Select distinct party.pname from party where party.accounttype=30 order by pname"
			VARHWC = "SELESPERSON"
			varCF = "3500"
			varFY = "1"
			rptfrom = "Select SalesPerson Wise Report"
			SK_LoadCusparty((sql), 0, VARHWC, varCF, varFY, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, (rptfrom), "", "", False)
			If SK_FrmCusparty.cbCheckReject.Checked = True Then
				SK_CloseMultiYearConns(cn, cs)
				Exit Function
			End If
			If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
				SK_CloseMultiYearConns(cn, cs)
				Exit Function
			End If

			For Scjk = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Scjk, 1) = 1 Then
					If VarPno1 = "" Then
						VarPno1 = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Scjk, 2) & "'"
					Else
						VarPno1 = VarPno1 & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(Scjk, 2) & "'"
					End If
				End If
			Next
		End If
		SK_FrmCusparty.Close()

		' Only the primary connection is closed here. The cs connections stay open because they
		' are stored in DispRecord and used by the report call.
		If cn.State = 1 Then
			cn.Close()
		End If
		frmCurrent = Nothing
		If cn.State = 1 Then
			cn.Close()
		End If
		' DispRecord is an array, so writing into it through the ByVal parameter changes the
		' caller's array. DispStack, by contrast, is returned through retval11.
		DispStack = DispStack + 1
		' Columns 1–22 hold the same values, in the same order, as the report call's arguments
		' except LoginOperator. Dates and numbers are stored as strings.
		DispRecord(DispStack, 0) = "Multi Year Sale HQtr / Party|PMS|" & 3
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = CStr(cdt1)
		DispRecord(DispStack, 4) = CStr(cdt2)
		DispRecord(DispStack, 5) = VarDate1
		DispRecord(DispStack, 6) = VarDate2
		DispRecord(DispStack, 7) = VarPno
		DispRecord(DispStack, 8) = VarPno1
		DispRecord(DispStack, 9) = cs
		DispRecord(DispStack, 10) = ArrFromDate
		DispRecord(DispStack, 11) = ArrToDate
		DispRecord(DispStack, 12) = VarPartynoguID
		DispRecord(DispStack, 13) = CStr(ClaimType)
		DispRecord(DispStack, 14) = CStr(tpcl1)
		DispRecord(DispStack, 15) = CStr(tpcl4)
		DispRecord(DispStack, 16) = CStr(tpcl5)
		DispRecord(DispStack, 17) = CStr(tpcl7)
		DispRecord(DispStack, 18) = CStr(tpcl9)
		' tpcl11 and tpcl12 are never assigned in this method, so both are recorded and passed as
		' 0.
		DispRecord(DispStack, 19) = CStr(tpcl11)
		DispRecord(DispStack, 20) = CStr(tpcl12)
		DispRecord(DispStack, 21) = headingg
		DispRecord(DispStack, 22) = rptfrom
		Call SK_MultipleYearSaleReportHqrParty_090210(myform, constring, cdt1, cdt2, VarDate1, VarDate2, VarPno, VarPno1, cs, ArrFromDate, ArrToDate, VarPartynoguID, ClaimType, tpcl1, tpcl4, tpcl5, tpcl7, tpcl9, tpcl11, tpcl12, headingg, rptfrom, LoginOperator)
		retval11.Clear()
		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)
		SK_MultipleYearSaleReportHqrParty_090210_main = retval11
	End Function

	''' <summary>
	''' Closes the primary connection and every open connection in cs. It tolerates a cs that was
	''' never allocated and slots not yet filled, which is the case on early cancels.
	''' </summary>
	Private Sub SK_CloseMultiYearConns(ByVal cn As ADODB.Connection, ByVal cs() As ADODB.Connection)
		' State 1 is the ADO open state. Closing only open connections avoids an error on ones
		' that never opened.
		If Not cn Is Nothing AndAlso cn.State = 1 Then cn.Close()
		If Not cs Is Nothing Then
			For Each c As ADODB.Connection In cs
				If Not c Is Nothing AndAlso c.State = 1 Then c.Close()
			Next
		End If
	End Sub
End Class
