' Collects a report period and company, group and party choices, then runs the scheme circular
' group-wise party-wise detail report. The period lives in the shared Module1.cdt1/cdt2 fields and
' comes from the passed dates, the company year or the date dialog. Sk_LoadCusparty then fills
' SK_FrmCusparty's three grids from queries on this connection, and the ticked rows are joined
' into comma lists. The function pushes an entry onto the caller's display record and calls
' MR_SchemeCircularPartyCompdetail with those lists. It returns the stack depth and record array
' in the shared retval11 collection.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex

	Function MR_SchemeCircularPartyComp_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		' Any failing statement is skipped and execution carries on with the next one, so a failed
		' query or grid read does not stop the function.
		On Error Resume Next
		Dim RetVal As Object
        Dim localErrorLog As New clsPmsErrorLog
		Dim cn As ADODB.Connection
		Dim cd1In As Object
		Dim cd2In As Object
		Dim rs As ADODB.Recordset
		Dim qstr As String
		Dim cdt2 As Date
		Dim cdt1 As Date
		Dim tmpcdt1 As String
		Dim tmpcdt2 As String
		Dim cQuer3 As String
		Dim cLab3 As String
		Dim cPer3 As String
		Dim cWid3 As String
		Dim cQuer4 As String
		Dim cLab4 As String
		Dim cPer4 As String
		Dim cWid4 As String
		Dim tmpfld1 As String
		Dim tmpfld2 As String
		Dim tmpsearch As String
		Dim cQuer5 As String
		Dim cLab5 As String
		Dim cPer5 As String
		Dim cWid5 As String
		Dim cQuer1 As String
		Dim cLab1 As String
		Dim cPer1 As String
		Dim cWid1 As String
		Dim cQuer2 As String
		Dim cLab2 As String
		Dim cPer2 As String
		Dim cWid2 As String
		Dim cval1 As String
		Dim cval2 As String
		Dim ReportLoad As Boolean
		Dim taxval As String
		Dim schemecircularcompselection, schemecircularpartyselection As String
		Dim Tschemecircularcompselection, Tschemecircularpartyselection As String
		Dim nu As Object
		Dim cval3 As String
		Dim cQuer6 As String
		Dim cLab6 As String
		Dim cPer6 As String
		Dim cWid6 As String
		Dim chkqty As Integer
		Dim cnt As Integer
		Dim i As Integer
		Dim rowcnt As Integer
		Dim cQuer7 As String
		Dim cLab7 As String
		Dim cPer7 As String
		Dim cWid7 As String
		Dim cval7 As String
		Dim CD1 As String
		Dim CD2 As String
		' This connection serves the company-year lookup and the three grid queries. It is closed
		' on each cancel path and once the grids have been read.
		cn = New ADODB.Connection
		cn.Open(constring)
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		ReportLoad = False
		tmpcdt1 = ""
		tmpcdt2 = ""
		' The period is kept in the Module1 fields because the date dialog and the code below read
		' it from there rather than from the parameters.
		Module1.cdt1 = cddt1
		Module1.cdt2 = cddt2
		
		' When the flag is False, the company table's yearfrom/yearto replace missing dates and
		' the date dialog is always shown. When it is True, the dialog appears only if either date
		' is missing.
		If UseReportDateUniv = False Then 
			rs = New ADODB.Recordset
			qstr = "SELECT yearfrom, yearto,prefix From company"
			rs.Open(qstr, cn, CursorTypeEnum.adOpenStatic)
			
			' A Date that was never set compares equal to the midnight-only string, so midnight
			' counts as no date.
			If IsDate(Module1.cdt1) = False Or Module1.cdt1 = "12:00:00 AM" Or (IsDate(Module1.cdt2) = False Or Module1.cdt2 = "12:00:00 AM") Then
				Module1.cdt1 = rs("yearfrom").Value
				Module1.cdt1.AddDays(-1)
				Module1.cdt2 = rs("yearto").Value
				Module1.cdt1.AddDays(1)
				cdt2 = rs("yearfrom").Value
				Module1.cdt1.AddDays(-1)
			Else
				Module1.cdt1 = cddt1
				Module1.cdt2 = cddt2
			End If
			rs.Close()
			' A dialog result of 5 abandons the report, and the function returns Nothing.
			If Sk_CallDateDialog(constring, 0) = 5 Then
				cn.Close()
				Exit Function
			End If
			
		Else
			If IsDate(Module1.cdt1) = False Or Module1.cdt1 = "12:00:00 AM" Or (IsDate(Module1.cdt2) = False Or Module1.cdt2 = "12:00:00 AM") Then
				If Sk_CallDateDialog(constring, 0) = 5 Then
					cn.Close()
					Exit Function
				End If
			End If
		End If
		
		' The MM/dd/yyyy form goes inside # delimiters in cQuer3, so 1 April 2024 becomes
		' #04/01/2024#.
		tmpcdt1 = Format(Module1.cdt1, "MM/dd/yyyy")
		tmpcdt2 = Format(Module1.cdt2, "MM/dd/yyyy")
		cddt1 = Module1.cdt1
		cddt2 = Module1.cdt2
		
		' Each grid gets a query, comma-separated column captions (cLab) and two comma lists
		' (cWid, cPer) with one entry per column. The first grid lists companies that own
		' products, the second lists product groups, and the third lists parties with sales in the
		' period.
		cQuer1 = "select distinct party.pname,party.pcode from product left join party on product.company=party.pcode where party.pname<>'' "
		cLab1 = "Company,Code"
		cWid1 = "1,1"
		cPer1 = "2800,800"
		cQuer2 = "Select distinct product.groupname,[group].gno from product left join [group] on product.groupname=[group].groupname "
		cLab2 = "Group,Code"
		cWid2 = "1,1"
		cPer2 = "1800,800"
		cQuer3 = "Select distinct party.pname,party.pcode from (sale left join saledetail on sale.invno=saledetail.invno) left join party on sale.pcode=party.pcode where sale.invdate between # " & tmpcdt1 & "# and # " & tmpcdt2 & "# and party.pname<>'' "
		cLab3 = "Party,Pcode:"
		cWid3 = "1,1"
		cPer3 = "2800,800"
		cQuer4 = "|SL|Summary,Detail"
		cLab4 = "Select:"
		cWid4 = "1"
		cPer4 = "1200"
		rs = New ADODB.Recordset
		' Shows the selection form. The code afterwards reads company codes from MSHFlexGrid1,
		' group names from MSHFlexGrid2 and party codes from MSHFlexGrid3.
		Call Sk_LoadCusparty(cQuer1, 0, cLab1, cPer1, cWid1, 1, cn, 0, "", "", cQuer2, 0, cLab2, cPer2, cWid2, 1, cn, cQuer3, 0, cLab3, cPer3, cWid3, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
		' The reject box being ticked means the user cancelled.
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			cn.Close()
			Exit Function
		End If
		cnt = 0
		' A grid of one row holds only its header, so there is nothing to choose.
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
			MsgBox("No Scheme Defined!!, Exiting.") : Exit Function
		Else
			ReportLoad = False
			i = 0
			If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
				Exit Function
			Else
				' Column 1 holds the tick flag (1 when ticked) and column 3 holds the code. Codes
				' are joined unquoted, so ticks on codes 12 and 15 give "12,15".
				For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
					If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 1) = 1 Then
						If schemecircularcompselection = "" Then
							schemecircularcompselection = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 3)
						Else
							schemecircularcompselection = schemecircularcompselection & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 3)
						End If
						chkqty = chkqty + 1
						i = i + 1
					End If
				Next 
				' When nothing is ticked, every row is taken, so an empty selection means all
				' companies.
				If i = 0 Then
					For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
						If schemecircularcompselection = "" Then
							schemecircularcompselection = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 3)
						Else
							schemecircularcompselection = schemecircularcompselection & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rowcnt, 3)
						End If
						chkqty = chkqty + 1
					Next 
				End If
			End If
			i = 0
			If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
				Exit Function
			Else
				' Parties follow the same rule: ticked codes from column 3, or every row when none
				' is ticked.
				For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
					If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(rowcnt, 1) = 1 Then
						If schemecircularpartyselection = "" Then
							schemecircularpartyselection = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(rowcnt, 3)
						Else
							schemecircularpartyselection = schemecircularpartyselection & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(rowcnt, 3)
						End If
						chkqty = chkqty + 1
						i = i + 1
					End If
				Next 
				If i = 0 Then
					For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
						If schemecircularpartyselection = "" Then
							schemecircularpartyselection = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(rowcnt, 3)
						Else
							schemecircularpartyselection = schemecircularpartyselection & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(rowcnt, 3)
						End If
						chkqty = chkqty + 1
					Next 
				End If
			End If
			i = 0
			Tschemecircularcompselection = ""
			' Group names come from column 2 and are each wrapped in single quotes for an SQL
			' list, so groups A and B give "'A','B'". No ticks again means all groups.
			For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
				If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 1) = 1 Then
					If Tschemecircularcompselection = "" Then
						Tschemecircularcompselection = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 2) & "'"
					Else
						Tschemecircularcompselection = Tschemecircularcompselection & ",'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 2) & "'"
					End If
					chkqty = chkqty + 1
					i = i + 1
				End If
			Next 
			
			If i = 0 Then
				For rowcnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
					If Tschemecircularcompselection = "" Then
						Tschemecircularcompselection = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 2) & "'"
					Else
						Tschemecircularcompselection = Tschemecircularcompselection & ",'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(rowcnt, 2) & "'"
					End If
					chkqty = chkqty + 1
				Next 
			End If
			' The grids are read before the form is closed, because closing it discards their
			' contents.
			cn.Close()
			
			SK_FrmCusparty.Close()
			If schemecircularcompselection = "" Then
				MsgBox("No Company Found!!,Exiting")
				Exit Function
			Else
				If schemecircularpartyselection = "" Then
					MsgBox("No Party Found!!,Exiting")
					Exit Function
				End If
			End If
		End If
		' Pushes one display entry. Column 0 holds the title, module and a code joined by "|", and
		' the remaining columns keep the inputs needed to rebuild the report.
		DispStack = DispStack + 1
		DispRecord(DispStack, 0) = "Scheme Circular Group Wise Party Wise Detail Report" & "|" & "PMS" & "|" & CStr(5)
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = tmpcdt1
		DispRecord(DispStack, 4) = tmpcdt2
		DispRecord(DispStack, 5) = CStr(Module1.cdt1)
		DispRecord(DispStack, 6) = CStr(Module1.cdt2)
		DispRecord(DispStack, 7) = cnt
		DispRecord(DispStack, 8) = schemecircularcompselection
		DispRecord(DispStack, 9) = Tschemecircularcompselection
		' Receives the unquoted company and party code lists and the quoted group list, along with
		' both date forms.
		MR_SchemeCircularPartyCompdetail(myform, constring, tmpcdt1, tmpcdt2, Module1.cdt1, Module1.cdt2, cnt, schemecircularcompselection, schemecircularpartyselection, Tschemecircularcompselection, LoginOperator, RptMenuPath, RptLegend, letterformat)
		' retval11 is shared, so it is cleared before reuse. Key "1" carries the stack depth and
		' key "2" carries the record array.
		retval11.Clear()
		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)

		Return retval11
	End Function
End Class
