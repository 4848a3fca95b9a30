' Fills a grid on the passed form with one row per processing record whose processing date lies
' between two dates and whose plan is among those derived from P_TCOM, then adds a count row and
' writes a user log entry. It opens its own ADODB connection and runs one static query through
' Rpt_CmdT. It then writes fourteen headed columns and formats dates and amounts row by row. The
' connection is closed at the end, or early if the query fails. Whether the form is shown or
' hidden is decided by letterformat before any grid work.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Math
Partial Public Class EvneVex
	Public Sub ProcessingReportDateWise(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		' Errors do not stop the method. The one error that is checked is the query failure below,
		' and Err.Clear ensures that check reflects only that open.
		On Error Resume Next
		Dim objerr As New clsPmsErrorLog
		Dim i, RowIndex As Integer
		Dim p_con As ADODB.Connection = New ADODB.Connection
		p_con.Open(constring)
		Dim colheading(15) As String
		Dim rstreport As New ADODB.Recordset
		' A letterformat of 0 shows the form, and any other value fills it while hidden.
		If letterformat = 0 Then
			myform.show()
		Else
			myform.Hide()

		End If
		myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
		myform.Text = ("Production Report Date Wise")
		myform.Label3.Text = ("Production Report Date Wise  From " & VB.Format(cdt1, "dd/MM/yyyy") & " To " & VB.Format(cdt2, "dd/MM/yyyy"))
		If rstreport.State = 1 Then rstreport.Close()
		Err.Clear()
		' p_Dt1 and p_Dt2 go between # marks exactly as passed, so they must already be in a form
		' the database reads as dates, while cdt1 and cdt2 only feed the caption. Rows come back
		' in processing date order, and the static cursor makes RecordCount usable.
		rstreport.Open(Rpt_CmdT(p_con, "select processing.* from processing where processing.DATEOFPROCESSING between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and planforprocessing in (" & Rpt_Marks(Rpt_Items(P_TCOM)) & ") order by dateofprocessing", Rpt_Items(P_TCOM)), , CursorTypeEnum.adOpenStatic)
		' On a failed query the user sees the error text, the connection is closed and the grid is
		' left as it was.
		If Err.Number <> 0 Then
			MsgBox(Err.Description)
			If p_con.State = 1 Then p_con.Close()
			Exit Sub
		End If
		' Two rows means the header plus one empty row for the first record, and the loop below
		' grows the grid one row at a time.
		myform.MSHFlexGrid1.Rows = 2
		myform.MSHFlexGrid1.set_Cols(14)
		myform.MSHFlexGrid1.FixedCols = 0
		If rstreport.RecordCount > 0 Then rstreport.MoveFirst()
		myform.MSHFlexGrid1.Clear()

		colheading(1) = "Prod. Serial"
		colheading(2) = "Prod. Date"
		colheading(3) = "Plan For Pr."
		colheading(4) = "Batch No."
		colheading(5) = "Mfg. Date"
		colheading(6) = "Expiry"
		colheading(7) = "RM Req. No."
		colheading(8) = "PM Req. No."
		colheading(9) = "Prod. Loss"
		colheading(10) = "Rej. Qty"
		colheading(11) = "Mfg. Cost"
		colheading(12) = "QC Qty."
		colheading(13) = "Narration"
		colheading(14) = "Remarks"
		RowIndex = 0
		' colheading is filled from index 1, so column c takes colheading(c + 1): column 0 gets
		' Prod. Serial and column 13 gets Remarks.
		Do While RowIndex <= 13
			myform.MSHFlexGrid1.set_TextMatrix(0, RowIndex, colheading(RowIndex + 1))
			RowIndex = RowIndex + 1
		Loop

		myform.MSHFlexGrid1.set_ColWidth(0, 2000)
		myform.MSHFlexGrid1.set_ColWidth(1, 1500)
		myform.MSHFlexGrid1.set_ColWidth(2, 2000)
		myform.MSHFlexGrid1.set_ColWidth(3, 2000)
		myform.MSHFlexGrid1.set_ColWidth(4, 2000)
		myform.MSHFlexGrid1.set_ColWidth(5, 2000)
		myform.MSHFlexGrid1.set_ColWidth(6, 2000)
		myform.MSHFlexGrid1.set_ColWidth(7, 2000)
		myform.MSHFlexGrid1.set_ColWidth(8, 2000)
		myform.MSHFlexGrid1.set_ColWidth(9, 2000)
		myform.MSHFlexGrid1.set_ColWidth(10, 2000)
		myform.MSHFlexGrid1.set_ColWidth(11, 2000)
		myform.MSHFlexGrid1.set_ColWidth(12, 4500)
		myform.MSHFlexGrid1.set_ColWidth(13, 4500)

		' In MSHFlexGrid alignment 1 is left-centre and 7 is right-centre, and only columns 9 to
		' 11 (Rej. Qty, Mfg. Cost, QC Qty.) are right aligned.
		myform.MSHFlexGrid1.set_ColAlignment(0, 1)
		myform.MSHFlexGrid1.set_ColAlignment(1, 1)




		myform.MSHFlexGrid1.set_ColAlignment(2, 1)
		myform.MSHFlexGrid1.set_ColAlignment(3, 1)
		myform.MSHFlexGrid1.set_ColAlignment(4, 1)

		myform.MSHFlexGrid1.set_ColAlignment(5, 1)
		myform.MSHFlexGrid1.set_ColAlignment(6, 1)
		myform.MSHFlexGrid1.set_ColAlignment(7, 1)
		myform.MSHFlexGrid1.set_ColAlignment(8, 1)
		myform.MSHFlexGrid1.set_ColAlignment(9, 7)
		myform.MSHFlexGrid1.set_ColAlignment(10, 7)
		myform.MSHFlexGrid1.set_ColAlignment(11, 7)
		myform.MSHFlexGrid1.set_ColAlignment(12, 1)
		myform.MSHFlexGrid1.set_ColAlignment(13, 1)
		RowIndex = 1
		i = 0

		' Each record fills row RowIndex and then adds one row, so an empty row always follows the
		' last filled one, and i counts the records.
		Do While rstreport.EOF = False
			myform.MSHFlexGrid1.set_TextMatrix(RowIndex, 0, rstreport.Fields("processingname").Value)
			' Dates and amounts are formatted per column: the processing date has a two-digit
			' year, the manufacturing date shows month and year only, and Prod. Loss and Mfg. Cost
			' keep two decimals, so 12.5 becomes 12.50 and 0 becomes 0.00.
			myform.MSHFlexGrid1.set_TextMatrix(RowIndex, 1, VB.Format(rstreport.Fields("dateofprocessing").Value, "dd/MM/yy"))
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(RowIndex, 2, rstreport.Fields("planforprocessing").Value)
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(RowIndex, 3, rstreport.Fields("batchno").Value)
			myform.MSHFlexGrid1.set_TextMatrix(RowIndex, 4, VB.Format(rstreport.Fields("mfgdate").Value, "MM/yyyy"))

			' UseDateInDMY chooses between month and year only and the full day, month and year
			' for the expiry column.
			If UseDateInDMY = False Then
				myform.MSHFlexGrid1.set_TextMatrix(RowIndex, 5, VB.Format(rstreport.Fields("expdate").Value, "MM/yyyy"))
			Else
				myform.MSHFlexGrid1.set_TextMatrix(RowIndex, 5, VB.Format(rstreport.Fields("expdate").Value, "dd/MM/yyyy"))
			End If
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(RowIndex, 6, rstreport.Fields("rnorm").Value)
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(RowIndex, 7, rstreport.Fields("rnopm").Value)

			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(RowIndex, 8, VB.Format(rstreport.Fields("prodloss").Value, "########0.00"))
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(RowIndex, 9, rstreport.Fields("rejqty").Value)
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(RowIndex, 10, VB.Format(rstreport.Fields("mfgcost").Value, "########0.00"))
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(RowIndex, 11, rstreport.Fields("qcqty").Value)
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(RowIndex, 12, rstreport.Fields("naration").Value)
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(RowIndex, 13, rstreport.Fields("remarks").Value)
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			RowIndex = RowIndex + 1
			i = i + 1
			rstreport.MoveNext()
		Loop

		' Trace with 3 records: rows 1 to 3 are filled, Rows ends at 5 and RowIndex at 4, and
		' these two steps make them 6 and 5, so the total lands on row 5 after a blank row 4. With
		' no records the total lands on row 2. Str puts a leading space before a positive number,
		' which the trims remove, giving Total-3.
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		RowIndex = RowIndex + 1
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_TextMatrix(RowIndex, 0, "Total-" & VB.LTrim(VB.RTrim(Str(i))))
		' The log receives the form title and at most the first 200 characters of the caption,
		' which holds the date range.
		WriteUserlog(myform.Text, VB.Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
		' State 1 means open, so a connection that never opened is not closed.
		If p_con.State = 1 Then p_con.Close()

	End Sub
End Class
