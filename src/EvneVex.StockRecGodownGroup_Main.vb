' Builds a group-wise sales and stock report from the user's choices. It first settles the date
' range: it uses the company's year dates when the given dates are blank, or asks through a date
' dialog. Two Sk_LoadCusparty dialogs then pick a godown, the rate types, an option flag and the
' item groups. The ticked groups go into the temp table, and the choices are pushed as a new frame
' onto DispStack/DispRecord before StockRecGodownGroup produces the report. If a dialog is
' cancelled or no group is ticked, the connection is closed and the function returns without
' recording anything.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex
	Public Function StockRecGodownGroup_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		' Errors from any later step are skipped and execution continues, so a failed query or
		' missing field does not halt the run.
		On Error Resume Next
		Dim i As Object
		Dim Myobj As clsPmsErrorLog = New clsPmsErrorLog
		Dim connection As ADODB.Connection = New ADODB.Connection
		connection.Open(constring)
		' The target form's grid and captions are cleared before new output is produced.
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		myform.Label3.Text = ""
		myform.text = ""
		Dim counter As Long
		Dim crtprname, utstr, Cusparty, sstr, Rstr, blankop, hstr, Fstr, OpenStr, cdt11, cdt22 As String
		Dim p1, p2, p3, p4, salep, Fileop, p5, counter1 As Double
		Dim IGST As Boolean
		Dim rsq As ADODB.Recordset = New ADODB.Recordset
		Dim rs As ADODB.Recordset = New ADODB.Recordset
		Dim rs1 As ADODB.Recordset = New ADODB.Recordset
		cdt1 = cddt1
		cdt2 = cddt2
		Dim sdt1, sdt2, yfdt1, prevdt1 As Date
		' When the universal report date is not used, a blank date (shown as "12:00:00 AM") is
		' replaced with the company table's yearfrom/yearto values.
		If UseReportDateUniv = False Then
			Dim rscn As ADODB.Recordset = New ADODB.Recordset
			Cusparty = "SELECT yearfrom, yearto,prefix From company"
			rscn.Open(Cusparty, connection, CursorTypeEnum.adOpenStatic)
			If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
				cdt1 = rscn("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = rscn("yearto").Value
				cdt1.AddDays(+1)
				yfdt1 = rscn("yearfrom").Value
				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			
			rscn.Close()
			' A date dialog result of 5 is treated as a cancel.
			If Sk_CallDateDialog(constring, 0) = 5 Then connection.Close() : Exit Function
		Else
			If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
				If Sk_CallDateDialog(constring, 0) = 5 Then connection.Close() : Exit Function
			End If
		End If
		
		cdt11 = Format(cdt1, "MM/dd/yyyy")
		cdt22 = Format(cdt2, "MM/dd/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2
		
		If Not IsDate(cdt1) Then
			connection.Close()
			Exit Function
		End If
		If Not IsDate(cdt2) Then
			connection.Close()
			Exit Function
		End If
		Cusparty = "select GodownName from Godown"
		Rstr = "Select Godown"
		hstr = "2000"
		Fstr = "1"
		
		OpenStr = "Select Godown Wise Report"
		' The first dialog lists every GodownName from the Godown table for selection.
		Call Sk_LoadCusparty(Cusparty, 0, Rstr, hstr, Fstr, 2, connection, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, OpenStr, "", "", False)
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			connection.Close()
			Exit Function
		End If
		If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
			connection.Close()
			Exit Function
		End If
		' If several rows are ticked, crtprname keeps the last ticked row's name.
		With SK_FrmCusparty.MSHFlexGrid1
			For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If .TextMatrix(i, 1) = 1 Then
					crtprname = .TextMatrix(i, 2)
				End If
			Next 
		End With
		
		SK_FrmCusparty.Close()
		
		' Rate types are given as a comma list, so the grid shows six rows in this order.
		Cusparty = "|SL|Purchase Rate,Sale Rate,Trade Rate,Inst Rate,Net Rate,MRP Rate"
		utstr = "OP/CL AMT Without Free"
		Rstr = "Select One"
		blankop = "Select"
		hstr = "1500"
		Fstr = "1,1,1,1,1,1"
		p1 = 0
		p2 = 0
		p3 = 0
		p4 = 0
		p5 = 0
		salep = 0
		rs1 = Nothing
		rs1 = New ADODB.Recordset
		' Group names are joined with commas for the group selector; for example, groups A, B and
		' C give "A,B,C". An empty table leaves sstr empty.
		rs1.Open("Select * from [Group]", connection, CursorTypeEnum.adOpenStatic)
		If rs1.RecordCount > 0 Then
			rs1.MoveFirst()
			Do While rs1.EOF = False
				If sstr = "" Then
					sstr = rs1("groupname").Value
				Else
					sstr = sstr & "," & rs1("groupname").Value
				End If
				rs1.MoveNext()
			Loop
		End If
		OpenStr = "Select Rate Type / Group Wise Report"
		Call Sk_LoadCusparty(Cusparty, 1, Rstr, hstr, Fstr, 2, connection, 0, "", "", utstr, 1, blankop, "2500", 1, 1, connection, sstr, 1, "Select Group", "1200", 1, 1, connection, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, OpenStr, "", "", False)
		
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			connection.Close()
			Exit Function
		End If
		If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
			connection.Close()
			Exit Function
		End If
		' Grid rows 1–6 map in order to p1, p2, p3, p4, p5 and salep. A ticked row sets its value
		' to -1 (True in VB), and an unticked row leaves it at 0.
		With SK_FrmCusparty.MSHFlexGrid1
			If .TextMatrix(1, 1) = 1 Then
				p1 = -1
			End If
			
			If .TextMatrix(2, 1) = 1 Then
				p2 = -1
			End If
			
			If .TextMatrix(3, 1) = 1 Then
				p3 = -1
			End If
			
			If .TextMatrix(4, 1) = 1 Then
				p4 = -1
			End If
			
			If .TextMatrix(5, 1) = 1 Then
				p5 = -1
			End If
			
			If .TextMatrix(6, 1) = 1 Then
				salep = -1
			End If
		End With
		
		' Ticking the single "OP/CL AMT Without Free" row sets IGST.
		If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
			IGST = True
		Else
			IGST = False
		End If

		rsq = Nothing
		rsq = New ADODB.Recordset
		' The temp table is emptied so that it holds only this run's groups.
		rsq.Open("delete * from temp", connection, CursorTypeEnum.adOpenDynamic)
		
		counter1 = 0
		Fileop = 0
		
		With SK_FrmCusparty.MSHFlexGrid3
			For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
				If .TextMatrix(i, 1) = 1 Then
					' Single quotes are doubled for the SQL literal, so Men's Wear is stored
					' through 'Men''s Wear'.
					rs.Open("insert into temp (dstring ) values( '" & Replace(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2), "'", "''") & "' )", connection, CursorTypeEnum.adOpenStatic)
					counter1 = counter1 + 1
					Fileop = Fileop + 1
				End If
			Next 
		End With
		' counter1 counts the groups inserted, and zero means there is nothing to report.
		If counter1 = 0 Then
			MsgBox("Pls Select Group...!!")
			connection.Close()
			Exit Function
		End If
		sdt1 = cdt1
		sdt2 = cdt2
		
		counter = DateDiff("d", sdt2, sdt1)
		prevdt1 = Format(cdt1.AddDays(-15), "dd/MM/yyyy")
		
		SK_FrmCusparty.Close()
		
		' Slot 0 holds the title, the PMS tag and 3. Slots 1–14 store, as strings, every input
		' that StockRecGodownGroup receives.
		DispStack = DispStack + 1
		DispRecord(DispStack, 0) = "Sales & Stock Statement Group Wise Summary|PMS|" & 3
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = CStr(cdt1)
		DispRecord(DispStack, 4) = CStr(cdt2)
		DispRecord(DispStack, 5) = cdt11
		DispRecord(DispStack, 6) = cdt22
		DispRecord(DispStack, 7) = crtprname
		DispRecord(DispStack, 8) = CStr(IGST)
		DispRecord(DispStack, 9) = CStr(p1)
		DispRecord(DispStack, 10) = CStr(p2)
		DispRecord(DispStack, 11) = CStr(p3)
		DispRecord(DispStack, 12) = CStr(p4)
		DispRecord(DispStack, 13) = CStr(p5)
		DispRecord(DispStack, 14) = CStr(salep)

		Call StockRecGodownGroup(myform, constring, cdt1, cdt2, cdt11, cdt22, crtprname, IGST, p1, p2, p3, p4, p5, salep, LoginOperator)

		' retval11 is cleared first, so only the stack depth (key "1") and the record array (key
		' "2") are returned.
		retval11.Clear()
		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)
		connection.Close()
		Return retval11
	End Function
End Class
