' Runs a product-wise register report. It picks the date range, lets the user choose parties, and
' records the run's inputs on a caller-supplied display stack before calling ProdwiseRInRegister.
' All steps share one ADODB connection, which is closed on each exit path before the report call.
' The module-level cdt1/cdt2 dates and the shared retval11 collection carry state between steps.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex

	Public Function ProdwiseRInRegister_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
		' Any failing statement is skipped and execution carries on, so a failed open or query
		' does not stop the flow.
		On Error Resume Next
		Dim t1 As String
		Dim t2 As String
		Dim Sqlstr As String
		Dim scheme As Integer
		Dim GST As Date
		Dim obj As clsPmsErrorLog = New clsPmsErrorLog
		Dim cCompany As ADODB.Connection
		cCompany = New ADODB.Connection
		cCompany.Open(constring)

		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		myform.label3.Text = ""
		myform.text = ""


		cdt1 = cddt1
		cdt2 = cddt2


		Dim rec As ADODB.Recordset
		If UseReportDateUniv = False Then
			rec = New ADODB.Recordset
			Sqlstr = "SELECT yearfrom, yearto,prefix From company"
			rec.Open(Sqlstr, cCompany, 3)
			' A date equal to "12:00:00 AM" is the unset Date value, so this takes the company
			' year bounds as the range. GST is only set in this branch; otherwise it stays at its
			' default.
			If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
				cdt1 = rec.Fields("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = rec.Fields("yearto").Value
				cdt1.AddDays(1)
				GST = rec.Fields("yearfrom").Value
				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			rec.Close()
			' A dialog result of 5 ends the function after closing the connection, so the caller
			' gets Nothing.
			If Sk_CallDateDialog(constring, 0) = 5 Then
				cCompany.Close()
				Exit Function
			End If
		Else
			If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
				If Sk_CallDateDialog(constring, 0) = 5 Then
					cCompany.Close()
					Exit Function
				End If
			End If
		End If

		t1 = Format(cdt1, "MM/dd/yyyy")
		t2 = Format(cdt2, "MM/dd/yyyy")

		cddt1 = cdt1
		cddt2 = cdt2


		'Party

		Dim C_Party As String
		Dim selectedcol2 As String
		Dim whereclause1 As String
		Dim fields As String
		Dim width As String
		Dim currentstyle As String


		currentstyle = "Select Party Wise Report"
		width = "5000,2000"
		selectedcol2 = "1,1"
		fields = "SELECT PARTY, PCODE"
		' The picker only lists parties whose accounttype is 1 or 2, sorted by name.
		whereclause1 = "select party.PNAME,PARTY.PCODE from party where accounttype=1 or accounttype=2 ORDER BY PNAME"

		Call SK_LoadCusparty(whereclause1, 0, fields, width, selectedcol2, 1, cCompany, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, currentstyle, "", "", False)

		If SK_FrmCusparty.cbCheckReject.Checked Then
			SK_FrmCusparty.Close()
			cCompany.Close()
			Exit Function
		End If

		Dim count As Integer
		count = 0
		Dim i As Object
		Dim j As Integer
		' A grid with a single row has no party rows, so nothing is reported.
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
			SK_FrmCusparty.Close()
			cCompany.Close()
			Exit Function
		Else
			For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				' Rows ticked with 1 in column 1 add their column 3 text to a comma list.
				If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
					If C_Party = "" Then
						C_Party = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
					Else
						C_Party = C_Party & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
					End If
					j = j + 1
					count = count + 1
				End If
			Next
			' With no rows ticked, every row is included, so rows A, B, C yield "A,B,C".
			If count = 0 Then
				For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
					If C_Party = "" Then
						C_Party = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
					Else
						C_Party = C_Party & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
					End If
					j = j + 1
				Next
			End If

			SK_FrmCusparty.Close()

			cCompany.Close()

			' DispStack is passed ByVal, so the new depth reaches the caller only through retval11
			' key "1". Writes into the DispRecord elements are visible to the caller.
			DispStack = DispStack + 1
			DispRecord(DispStack, 0) = "HQtr/Party Wise Sale Report|PMS|" & 5
			DispRecord(DispStack, 1) = myform
			DispRecord(DispStack, 2) = constring
			DispRecord(DispStack, 3) = t1
			DispRecord(DispStack, 4) = t2
			DispRecord(DispStack, 5) = CStr(cdt1)
			DispRecord(DispStack, 6) = CStr(cdt2)
			DispRecord(DispStack, 7) = C_Party
			DispRecord(DispStack, 8) = CStr(scheme)
			DispRecord(DispStack, 9) = CStr(GST)

			ProdwiseRInRegister(myform, constring, t1, t2, cdt1, cdt2, C_Party, scheme, GST, LoginOperator, RptMenuPath, RptLegend, LetterFormat)


			' retval11 is not created here, so these keys are added to whatever that collection
			' already holds.
			retval11.Add("1", DispStack)
			retval11.Add("2", DispRecord)
			Return retval11

		End If

	End Function
End Class
