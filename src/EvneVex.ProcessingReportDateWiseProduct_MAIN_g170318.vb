' Gathers a date range and a list of batch names for a date-wise production report, then passes
' them to ProcessingReportDateWiseProduct_g170318. When UseReportDateUniv is False and the passed
' dates are unusable, the dates come from the company table's year bounds. Sk_CallDateDialog can
' then end the run. Sk_LoadCusparty fills the SK_FrmCusparty grid from batchtable, and the ticked
' rows become a quoted, comma-separated list. The chosen values are also stored in DispRecord at
' the next DispStack slot before the report call.
Option Strict Off
Option Explicit On

Imports ADODB


Partial Public Class EvneVex

	Public Sub ProcessingReportDateWiseProduct_MAIN_g170318(ByVal myform As Object, ByVal ADOStrcnn As Object, ByVal UseReportDateUniv As Object, ByVal cddt1 As Object, ByVal cddt2 As Object, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As Object)

		' Any runtime error moves on to the next statement, so later steps still run after a
		' failed query or grid access.
		On Error Resume Next

		Dim mycn As Object
		Dim myprint As Object
		Dim ShowReportCriteria As Object
		Dim myloadbankrec As ADODB.Recordset
		Dim sqlstr As String
		Dim fdt As String
		Dim tdt As String
		Dim myBanktable_TableName As String
		Dim myBanktable_FieldName As String
		Dim myBanktable_FieldWidth As String
		Dim myBanktable_FieldType As String
		Dim ProductName As String
		Dim myadodb As ADODB.Connection

		myadodb = New ADODB.Connection

		mycn = ADOStrcnn
		myadodb.Open(ADOStrcnn)

		Call SK_FrmCusparty.MSHFlexGrid1.Clear()
		Call SK_FrmCusparty.MSHFlexGrid1.Clear()
		cdt1 = cddt1
		cdt2 = cddt2

		If UseReportDateUniv = False Then

			myloadbankrec = New ADODB.Recordset
			sqlstr = "SELECT yearfrom, yearto,prefix From company"
			myloadbankrec.Open(sqlstr, myadodb, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

			' A date is unusable when it is not a date or equals "12:00:00 AM". If either bound is
			' unusable, both are taken from the first company row's yearfrom and yearto.
			If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
				cdt1 = myloadbankrec.Fields("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = myloadbankrec.Fields("yearto").Value
				cdt1.AddDays(+1)
				h_cdt1 = myloadbankrec.Fields("yearfrom").Value
				cdt1.AddDays(-1)
			Else
				cdt1 = CDate(cddt1)
				cdt2 = CDate(cddt2)
			End If

			myloadbankrec.Close()

			' A dialog result of 5 closes the connection and ends the sub without a report.
			If Sk_CallDateDialog(mycn, 0) = 5 Then myadodb.Close() : Exit Sub

		Else
			' With UseReportDateUniv set, the dialog appears only when the current dates are
			' unusable.
			If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
				If Sk_CallDateDialog(mycn, 0) = 5 Then myadodb.Close() : Exit Sub
			End If
		End If

		' Dates are formatted month first, so 1 April 2017 becomes "04/01/2017".
		fdt = Format(cdt1, "MM/dd/yyyy")
		tdt = Format(cdt2, "MM/dd/yyyy")

		cddt1 = CObj(cdt1)
		cddt2 = CObj(cdt2)

		myBanktable_TableName = "select batchtablename from batchtable order by batchtablename"
		myBanktable_FieldName = "SELECT BATCHNAME"
		myBanktable_FieldWidth = "3500"
		myBanktable_FieldType = "1"
		' Loads the batch names into the selection grid, whose row 0 is a header.
		Call Sk_LoadCusparty((myBanktable_TableName), 0, (myBanktable_FieldName), myBanktable_FieldWidth, myBanktable_FieldType, 1, (myadodb), 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

		' A checked reject box on the selection form ends the run without a report.
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			myadodb.Close()
			Exit Sub
		End If

		Dim Forcnt As Integer

		Dim mcntbk As Integer
		Dim mcnt As Integer

		mcntbk = 0

		' A row count of 1 means the grid holds only its header, so there are no batches.
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then myadodb.Close() : Exit Sub

		For Forcnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
			' A 1 in column 1 marks a ticked row, and column 2 holds the batch name. Ticking
			' batches A and C gives "'A','C'", a form ready for a SQL IN list.
			If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Forcnt, 1) = 1 Then

				If ProductName = "" Then
					ProductName = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Forcnt, 2) & "'"
				Else
					ProductName = ProductName & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Forcnt, 2) & "'"
				End If

				mcnt = mcnt + 1
				mcntbk = mcntbk + 1

			End If
		Next Forcnt

		' If nothing was ticked, every batch in the grid is used.
		If mcntbk = 0 Then
			For Forcnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If ProductName = "" Then
					ProductName = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Forcnt, 2) & "'"
				Else
					ProductName = ProductName & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(Forcnt, 2) & "'"
				End If

				mcnt = mcnt + 1

			Next Forcnt
		End If

		myadodb.Close()

		DispStack = DispStack + 1

		' Slots 0 to 7 hold the title, form, connection string, formatted dates, raw dates and
		' batch list.
		DispRecord(DispStack, 0) = "Production Report Date Wise"
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = mycn
		DispRecord(DispStack, 3) = fdt
		DispRecord(DispStack, 4) = tdt
		DispRecord(DispStack, 5) = CStr(cdt1)
		DispRecord(DispStack, 6) = CStr(cdt2)
		DispRecord(DispStack, 7) = ProductName

		Call ProcessingReportDateWiseProduct_g170318(myform, CStr(mycn), (fdt), (tdt), (cdt1), (cdt2), ProductName, CStr(LoginOperator), CStr(myprint), CStr(ShowReportCriteria), (0))

		Exit Sub

	End Sub

End Class
