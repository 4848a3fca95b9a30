' Gathers the options for a company/product-wise sales report and hands them to the report
' routines. It resolves the date range, asks the user to choose sales people, transaction types,
' options and groups through the shared SK_FrmCusparty form, and turns those choices into code
' lists and numeric flags. It then pushes the arguments onto the caller's DispRecord stack and
' calls MR_SPGroupProdcutwise or MR_SPProdcutwise. It uses the class-level dates cdt1 and cdt2 and
' the shared retval11 collection, which is rebuilt as the return value.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex
	
	Public Function MR_SPProdcutwise_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		' Errors do not stop the function, so each later statement still runs after a failed query
		' or a missing grid cell.
		On Error Resume Next
		Dim rt As clsPmsErrorLog
		Dim mycon As ADODB.Connection
		Dim rs As ADODB.Recordset
		' Filled only when the dates come from the company year row; on every other path it keeps
		' its default Date value when passed on.
		Dim fyf As Date
		Dim cptypes As String
		Dim sales As String
		Dim smnm As String
		Dim smnm1 As String
		Dim sqlstring As String
		Dim sqlstring1 As String
		Dim myrepname As String
		Dim hcalls As String
		Dim wdths As String
		Dim hvals As String
		Dim temp As String
		Dim temp1 As String
		Dim repspd As String
		Dim i As Object
		Dim cntgroup2 As Integer
		Dim cntgroup As Integer
		Dim smnm2 As String
		Dim fdt2 As String
		Dim cns2 As String
		Dim hvals2 As String
		Dim smnm3 As String
		Dim gn As String
		Dim gn1 As Double
		Dim gn2 As Double
		Dim gn3 As Double
		Dim gn4 As Integer
		Dim tmp As Integer
		Dim zcl As Integer
		
		cntgroup2 = 0
		
		rt = New clsPmsErrorLog
		
		mycon = New ADODB.Connection
		mycon.Open(constring)
		
		myform.mshflexgrid1.rows = 0
		
		myform.mshflexgrid1.set_cols(0)
		
		cdt1 = cddt1
		cdt2 = cddt2
		'''''FORM DATE'''''''''''''''''
		If UseReportDateUniv = False Then
			rs = New ADODB.Recordset
			sqlstring = "SELECT yearfrom, yearto,prefix From company"
			rs.Open(sqlstring, mycon, ADODB.CursorTypeEnum.adOpenStatic)
			' A missing date, or one equal to midnight, counts as unset, and the range falls back
			' to the company's yearfrom and yearto.
			If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then 
				cdt1 = rs.Fields("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = rs.Fields("yearto").Value
				cdt1.AddDays(+1)
				fyf = rs.Fields("yearfrom").Value
				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			rs.Close()
			' A return value of 5 from the date dialog ends the function with no result after
			' closing the connection.
			If Sk_CallDateDialog(constring, 0) = 5 Then
				mycon.Close()
				Exit Function
			End If
			
		Else
			If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then 
				If Sk_CallDateDialog(constring, 0) = 5 Then
					mycon.Close()
					Exit Function
				End If
			End If
		End If
		
		'''''FORM DATE'''''''''''''''''
		'''''''''''''''''''''''''''''''
		
		repspd = Format(cdt1, "MM/dd/yyyy")
		' The MM/dd/yyyy text is placed inside # delimiters in the SQL below, so the range is read
		' month-first whatever the system locale is.
		fdt2 = Format(cdt2, "MM/dd/yyyy")
		
		cddt1 = cdt1
		cddt2 = cdt2
		
		'''''SELECT PARTY''''
		myrepname = "|SL|Sale, TransferOut"
		
		temp = "3000"
		
		temp1 = "1"
		
		sales = "Select Type"
		
		' Lists sales people (accounttype 30) who appear on sale lines dated inside the range.
		smnm = "SELECT  party.pname AS pname , party.pcode as pcode" & _
			" FROM  (saledetail left join sale on saledetail.invno=sale.invno)" & _
			" left join party" & _
			" on saledetail.salespersonno=party.pcode" & _
			" WHERE accounttype=30 and sale.invdate between # " & repspd & "# and # " & fdt2 & "# "
		
		smnm1 = " SELECT  party.pname AS pname , party.pcode as pcode" & _
			" From (transferoutdetail left join transferout on transferoutdetail.invno=transferout.invno)" & _
			" left join party" & _
			" on transferoutdetail.salespersonno=party.pcode" & _
			" WHERE accounttype=30 and transferout.invdate between # " & repspd & "# and # " & fdt2 & "#"
		
		
		' Joins the sale and transfer-out lists, then DISTINCT keeps one row for a person found in
		' both.
		smnm2 = "select distinct mr.pname,mr.pcode from (" & smnm & " union all " & smnm1 & ") as mr" & " order by mr.pname"
		
		
		hcalls = "Party Name , pcode"
		
		wdths = "3500,1000"
		
		hvals = "1,1"
		
		
		' FOR PRODUCTWISE
		sqlstring1 = "|SL|Incl. Free In Net Wt. , Inc. Sales Return(F5), Inc. Tout Return(F5),Group Wise"
		cptypes = "Select type"
		
		'CPCMBX
		cns2 = "3000"
		
		'MNU
		hvals2 = "1"
		
		
		' Shows the selection form with the lists built above: transaction types, sales people,
		' report options and groups from the [group] table.
		Call Sk_LoadCusparty(myrepname, 1, sales, temp, temp1, 1, mycon, 0, "", "SHOW CASES", smnm2, 0, hcalls, wdths, hvals, 1, mycon, sqlstring1, 1, cptypes, cns2, hvals2, 1, mycon, "Select groupname,gno from [group] order by groupname", 0, "Group,Code", "1200,800", "1,1", 1, mycon, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
		
		' When the user rejects the form, the connection is closed and the function returns
		' nothing.
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			mycon.Close()
		Else
			
			' FOR CHECKING THE SELECTION OF PARTY AND PRODUCT IS NULL
			If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then mycon.Close() : Exit Function
			SK_FrmCusparty.MSHFlexGrid4.Visible = False
			' A grid with one row holds only its header, so the user has nothing to choose from.
			If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then mycon.Close() : Exit Function
			
			' Joins the column 3 codes of the ticked rows. For example, ticking rows with codes
			' 101 and 205 gives "101,205".
			For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
				If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix((i), (1)) = 1 Then
					If smnm3 = "" Then
						smnm3 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix((i), (3))
					Else
						smnm3 = smnm3 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix((i), (3))
					End If
					cntgroup2 = cntgroup2 + 1
					cntgroup = cntgroup + 1
				End If
			Next 
			' With nothing ticked, every listed code is used instead.
			If cntgroup = 0 Then
				For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
					If smnm3 = "" Then
						smnm3 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix((i), (3))
					Else
						smnm3 = smnm3 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix((i), (3))
					End If
					cntgroup2 = cntgroup2 + 1
				Next 
			End If
			If smnm3 = "" Then mycon.Close() : Exit Function
			cntgroup = 0
			' Group codes are quoted for a text IN list, for example "'A','B'".
			For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
				If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix((i), (1)) = 1 Then
					If gn = "" Then
						gn = "'" & SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix((i), (2)) & "'"
					Else
						gn = gn & "," & "'" & SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix((i), (2)) & "'"
					End If
					cntgroup = 1
				End If
			Next 
			If cntgroup = 0 Then
				For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
					If gn = "" Then
						gn = "'" & SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix((i), (4)) & "'"
					Else
						gn = gn & "," & "'" & SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix((i), (4)) & "'"
					End If
				Next 
				
			End If
			gn1 = 0
			gn2 = 0
			gn3 = 0
			
			' Option rows follow the order in sqlstring1. Row 1 is inverted, so ticking "Incl.
			' Free In Net Wt." gives gn1 = 0. Row 4 (Group Wise) picks the report routine.
			If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
				gn1 = 0
			Else
				gn1 = 1
			End If
			If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
				gn2 = 1
			Else
				gn2 = 0
			End If
			If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
				gn3 = 1
			Else
				gn3 = 0
			End If
			If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(4, 1) = 1 Then
				tmp = 1
			Else
				tmp = 0
			End If
			
			
			' Rows 1 and 2 are Sale and TransferOut. Ticking both or neither gives 1, Sale alone
			' gives 2, and TransferOut alone gives 3.
			If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
				gn4 = 1
			ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then 
				gn4 = 2
			ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then 
				gn4 = 3
			End If
			
			If tmp = 1 Then
				SK_FrmCusparty.MSHFlexGrid4.Visible = True
			End If
			If SK_FrmCusparty.Check1.Checked = True Then
				zcl = 1
			Else
				zcl = 0
			End If
			
			SK_FrmCusparty.Close()
			mycon.Close()
			' Records this report's arguments under a tag ending in 6, so the report can be
			' replayed later from the stack.
			DispStack = DispStack + 1
			DispRecord(DispStack, 0) = "Company/Product Wise Debit Register|PMS|" & 6
			DispRecord(DispStack, 1) = myform
			DispRecord(DispStack, 2) = constring
			DispRecord(DispStack, 3) = gn
			DispRecord(DispStack, 4) = repspd
			DispRecord(DispStack, 5) = fdt2
			DispRecord(DispStack, 6) = CStr(cdt1)
			DispRecord(DispStack, 7) = CStr(cdt2)
			DispRecord(DispStack, 8) = smnm3
			DispRecord(DispStack, 9) = CStr(gn1)
			DispRecord(DispStack, 10) = CStr(gn2)
			DispRecord(DispStack, 11) = CStr(gn3)
			DispRecord(DispStack, 12) = CStr(gn4)
			DispRecord(DispStack, 13) = CStr(zcl)
			DispRecord(DispStack, 14) = CStr(fyf)
			' The group-wise report also receives the quoted group list gn. The other branch
			' pushes a second entry tagged 5 without gn.
			If tmp = 1 Then 
				Call MR_SPGroupProdcutwise(myform, constring, gn, repspd, fdt2, cdt1, cdt2, smnm3, gn1, gn2, gn3, gn4, zcl, fyf, LoginOperator, RptMenuPath, RptLegend, letterformat)
			Else
				' This second entry keeps the same values but shifts them down one column because
				' gn is absent.
				DispStack = DispStack + 1
				DispRecord(DispStack, 0) = "Company/Product Wise Debit Register|PMS|" & 5
				DispRecord(DispStack, 1) = myform
				DispRecord(DispStack, 2) = constring
				DispRecord(DispStack, 3) = repspd
				DispRecord(DispStack, 4) = fdt2
				DispRecord(DispStack, 5) = CStr(cdt1)
				DispRecord(DispStack, 6) = CStr(cdt2)
				DispRecord(DispStack, 7) = smnm3
				DispRecord(DispStack, 8) = CStr(gn1)
				DispRecord(DispStack, 9) = CStr(gn2)
				DispRecord(DispStack, 10) = CStr(gn3)
				DispRecord(DispStack, 11) = CStr(gn4)
				DispRecord(DispStack, 12) = CStr(zcl)
				DispRecord(DispStack, 13) = CStr(fyf)
				Call MR_SPProdcutwise(myform, constring, repspd, fdt2, cdt1, cdt2, smnm3, gn1, gn2, gn3, gn4, zcl, fyf, LoginOperator, RptMenuPath, RptLegend, letterformat)
			End If
			' DispStack is passed by value, so the new stack depth reaches the caller only through
			' key "1" of this collection.
			retval11.Clear()
			retval11.Add("1", DispStack)
			retval11.Add("2", DispRecord)
			MR_SPProdcutwise_Main = retval11
			
		End If
		
	End Function
End Class
