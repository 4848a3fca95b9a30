' Fills a flex grid on the given form with each company's sales value per month over a date range,
' plus period totals and per-company totals. The main routine loads the companies (party rows with
' account type 2 whose codes survive CompanyCodeList_07042021) and sizes the grid from that count
' and from the number of periods between the two dates. Then, period by period, it queries each
' company's summed quantity times rate. Per-company sums accumulate in CatsArray across periods,
' so the total column and grand total are written after the period loop; the shared party
' recordset is rewound at the start of each period.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex
	
	
	Sub CompProductWiseSaleReportCompany_All_OriginalRunning07042021(ByVal myform As Object, ByVal constring As Object, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Object, ByVal cdt2 As Object, ByVal P_Date1 As Object, ByVal c_code As Object, ByVal LoginOperator As Object, ByVal RptMenuPath As Object, ByVal RptLegend As Object)
		' With this in force, a failing statement is skipped and the routine carries on, so a
		' failed connection or query leaves cells unwritten rather than stopping the report.
		On Error Resume Next
		Dim ErrObj As New clsPmsErrorLog
		Dim conn As New ADODB.Connection
		Dim rs1 As ADODB.Recordset ''Dated 12112010
		conn.Open(constring)
		''''''
		Dim i, j, ColIndex As Integer
		Dim ColumnHead() As String
		Dim strText, msg, Msg1, strSQL As String
		Dim Val1, Val2, Val3, RowIndex As Integer

		Dim ColWidth As Integer
		Dim dtDate1, dtDate2, TmpDate1, TmpDate2, TmpDate3, TmpDate4, TmpDate5, TmpDate6 As Date
		Dim TmpDate_Temp As Date
		Dim RowCount As Integer

		Dim SaleArea As String
		''Dated 26102010

		Dim SSqlDbGrpVal As Long
		Dim ActCode As Integer
		Dim OldRecord As Boolean
		Dim StockValue, GrandTotal, temp_Grand As Double
		Dim temp_Val1 As Integer
		Dim temp_Val2 As Double
		Dim rs_LastYearYear As ADODB.Recordset
		Dim rs_TotalNew As New ADODB.Recordset
		Dim rs As New ADODB.Recordset
		Dim rsLastMonth As ADODB.Recordset
		'''''''

		'''' code Added for Months Calculation
		Dim MonthCount As Integer
		''''Dated 19112010
		Dim DateFirst, strLastDate As DateTime
		Dim Temp0, Temp1 As Integer
		Dim strstr As String
		Dim MonthYear() As String
		Dim AryMonthYear() As String
		Dim strDay As String
		Dim TmpArrayCounter As Integer
		Dim ArrayCounterIncremental As Integer
		''''Dated 19112010
		Dim procId As Integer

		''Added for Cats

		Dim CatsArray As Object
		Dim BCatsArray As Object
		Dim CatNoMSt As Integer
		Dim Index As Long
		Dim CatGrandTotal As Double
		Dim BCatGrandTotal As Double
		Dim BColSum As Double
		'''''''''''''

		i = 1
		'''Dated 15112010

		''Added for Cats 18 112010
		strstr = "select count(*) as aa from party where accounttype=2 and pcode in (" & CompanyCodeList_07042021(c_code) & ")"
		rs = Nothing
		rs = New ADODB.Recordset
		rs.Open(strstr, conn, ADODB.CursorTypeEnum.adOpenStatic)
		CatNoMSt = rs("aa").Value
		If Not IsNothing(rs) Then
			If (rs.State = 1) Then
				rs.Close()
			End If
			rs = Nothing
		End If

		' The arrays get one slot per company plus index 0; rows are filled from index 1, so a
		' count of 3 uses slots 1 to 3.
		ReDim CatsArray(CatNoMSt)
		ReDim BCatsArray(CatNoMSt)
		'''''Dated 15112010
		'''Dated 28072010 for CodeCats   
		CatNoMSt = CatNoMSt + 4
		'''''''Dated 10012011  Party Add for Optimisatioon

		strstr = "select party.* from party where accounttype=2 and pcode in (" & CompanyCodeList_07042021(c_code) & ")"
		'''''''''Dated 10012011

		rs = Nothing
		rs = New ADODB.Recordset
		rs.Open(strstr, conn, ADODB.CursorTypeEnum.adOpenStatic)

		dtDate1 = cdt1
		dtDate2 = cdt2

		myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

		myform.Text = "|| Monthly Company Comparative Analysis ||"
		myform.Label3.Text = "Monthly Comparison [All Company] From : " & Format(cdt1, "dd/MM/yy") & "  To  " & Format(cdt2, "dd/MM/yy")

		''Dated 19112010

		TmpDate1 = dtDate1
		TmpDate2 = dtDate2

		' RowCount counts grid columns: 1 for the name, 2 per period and 2 more for the totals, so
		' a two-month range gives 1 + 2 + 2 + 2 = 7.
		RowCount = 1


		Do While TmpDate1 <= TmpDate2
			RowCount = RowCount + 2
			ReturnDate(TmpDate1, Nothing, Nothing)

			TmpDate1 = TmpDate1.AddMonths(Val(TmpDate5) - Val(TmpDate3) + 1)
		Loop
		'Dated 27102010

		RowCount = RowCount + 2

		ReDim ColumnHead(RowCount)
		ColIndex = 1
		ColumnHead(ColIndex) = "COMPANY NAME"

		'''End
		ColIndex = ColIndex + 1
		TmpDate_Temp = dtDate1

		' Header pairs fill indices up to RowCount - 2; for 7 columns that is indices 2 to 5,
		' leaving 6 and 7 for the totals. The step per period must match the counting loop above,
		' or headers and columns drift apart.
		Do While ColIndex < (RowCount - 1)
			ColumnHead(ColIndex) = UCase(Format(TmpDate_Temp, "MMM yyyy")) & "(AMT)"

			ColIndex = ColIndex + 1

			ColumnHead(ColIndex) = UCase(Format(TmpDate_Temp, "MMM yyyy")) & "(B.AMT)"

			ReturnDate(TmpDate_Temp, Nothing, Nothing)

			TmpDate_Temp = TmpDate_Temp.AddMonths(Val(TmpDate5) - Val(TmpDate3) + 1)

			ColIndex = ColIndex + 1
		Loop

		ColumnHead(ColIndex) = "TOTAL(AMT)"
		ColIndex = ColIndex + 1
		''''Dated 04122010

		ColumnHead(ColIndex) = "TOTAL(B.AMT)"
		ColIndex = ColIndex + 1

		' Rows are the company count plus 4: a header row, one row per company, a blank row and
		' the totals row. With 3 companies that gives rows 0 to 6, with totals on row 5.
		myform.MSHFlexGrid1.Rows = CatNoMSt
		''''''''''
		myform.MSHFlexGrid1.set_Cols(RowCount)

		myform.MSHFlexGrid1.fixedrows = 1

		'''''''''For Column Width

		For j = 1 To RowCount
			' Header index j maps to grid column j - 1.
			myform.MSHFlexGrid1.set_TextMatrix(0, j - 1, ColumnHead(j))
			' Width grows by 120 per header character plus 300, with a floor of 1300; a
			' 13-character header gets 1860.
			ColWidth = Math.Max(1300, Len(ColumnHead(j)) * 120 + 300)
			myform.MSHFlexGrid1.set_ColWidth(j - 1, ColWidth)
		Next

		'''''''''''''''''End

		myform.MSHFlexGrid1.set_ColWidth(0, Math.Max(2500, Len(ColumnHead(1)) * 120 + 300))

		myform.MSHFlexGrid1.set_ColAlignment(0, 1)

		myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1) ''For Heading

		''''''''''''''''''''''''Aligment

		For j = 1 To RowCount - 1
			myform.MSHFlexGrid1.set_ColAlignment(j, 7)
			myform.MSHFlexGrid1.set_ColAlignmentfixed(j, 7)
		Next

		myform.MSHFlexGrid1.set_ColAlignmentFixed(RowCount - 1, 7)

		''''''''''''''Alignment
		myform.Show()

		temp_Val1 = 1

		If (DateDiff("M", dtDate1, dtDate2) = 0) Then
			Temp1 = 1
		End If

		Do While dtDate1 <= dtDate2
			Dim LABEL_PROCESS As String

			' On the first period the recordset sits on its first record, so position 1 starts the
			' progress process. On later periods the previous pass left it at end of file, so the
			' status check runs instead, and a True result closes everything and leaves.
			RowIndex = rs.AbsolutePosition

			Index = RowIndex

			msg = "Monthly Company Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

			If Val(Index) = 1 Then
				procId = pmsSetProcess("Please Wait !!! Preparing Report.....", msg)
			Else
				If pmsProcessStatus(procId, "") = True Then
					rs.Close()
					conn.Close()
					Exit Sub
				End If
			End If

			LABEL_PROCESS = "Gathering Information....."

			'''' code Added for Months Calculation

			ReturnDate(dtDate1, TmpDate3, TmpDate5)

			cdt1 = TmpDate3
			cdt2 = TmpDate5

			''''''''''''''  End Months Calculation

			'''''''''''''''counter desc

			''Decleared 18022011 for Buyer
			Dim BIpAmt As String

			' With no companies the routine stops here, before any totals are written.
			If rs.RecordCount > 0 Then
				rs.MoveFirst()
			Else
				rs.Close()
				conn.Close()
				Call pmsCloseProcess(procId)
				Exit Sub
			End If

			''counter desc
			Dim BRowSum As Double
			BColSum = 0
			BRowSum = 0

			j = 1

			Do While Not rs.EOF
				ActCode = rs("pcode").Value
				Dim strSSQ As String

				' The sum covers sale lines whose invoice falls in the period and whose product
				' belongs to this company. Dates use # literals in month/day/year order, and the
				' code is inserted as a trimmed number.
				strstr = "select sum(quantity*rate) as sss from  saledetail where (invno in (select sale.invno from  sale where ((invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# ))) and pno1 in (select pno1 from product where company=" + LTrim(RTrim(Str(ActCode))) + "))"

				''''''End
				rs_TotalNew = Nothing
				rs_TotalNew = New ADODB.Recordset
				rs_TotalNew.Open(strstr, conn, ADODB.CursorTypeEnum.adOpenStatic)
				''''1ST COLUMN
				If temp_Val1 = 1 Then
					Dim varStr As String

					varStr = ""
					varStr = varStr + rs("pname").Value

					myform.MSHFlexGrid1.set_TextMatrix(j, 0, varStr)
				End If

				''''2ND COLUMN
				If Not IsDBNull(rs_TotalNew.Fields("SSS").Value) Then

					' Only positive sums are shown and added to both the period total and the
					' company's running total in CatsArray(j); null, zero or negative sums show
					' 0.00.
					If rs_TotalNew.Fields("SSS").Value > 0 Then

						myform.MSHFlexGrid1.set_TextMatrix(j, temp_Val1, Format(Val(rs_TotalNew.Fields("SSS").Value), "########0.00"))

						BColSum = Val(BColSum) + rs_TotalNew.Fields("SSS").Value
						CatsArray(j) = Val(CatsArray(j)) + rs_TotalNew.Fields("SSS").Value
					Else
						myform.MSHFlexGrid1.set_TextMatrix(j, temp_Val1, Format(Val(0), "########0.00"))
					End If

				Else
					myform.MSHFlexGrid1.set_TextMatrix(j, temp_Val1, Format(Val(0), "########0.00"))
				End If
				If Not IsNothing(rs_TotalNew) Then
					If (rs_TotalNew.State = 1) Then
						rs_TotalNew.Close()
					End If
					rs_TotalNew = Nothing
				End If
				j = j + 1
				rs.MoveNext()
			Loop

			''''For Total Grand total Code
			myform.MSHFlexGrid1.set_TextMatrix(j + 1, temp_Val1, Format(Val(BColSum), "########0.00"))
			myform.MSHFlexGrid1.Row = j + 1
			myform.MSHFlexGrid1.Col = temp_Val1
			myform.MSHFlexGrid1.CellBackColor = Color.Yellow

			' Only the AMT columns 1, 3, 5 and so on are written; the B.AMT columns between them
			' stay empty.
			temp_Val1 = temp_Val1 + 2

			' Advances to the next period start by the period's month span plus one.
			dtDate1 = dtDate1.AddMonths(DateDiff(VB.DateInterval.Month, TmpDate3, TmpDate5) + 1)
		Loop
		''Code Addedd for Sum of All Columns
		BColSum = 0
		ColIndex = 1
		' Writes each company's total across periods into the TOTAL(AMT) column, RowCount - 2, and
		' adds them up for the grand total.
		Do While ColIndex < j
			myform.MSHFlexGrid1.set_TextMatrix(ColIndex, RowCount - 2, Format(Val(CatsArray(ColIndex)), "########0.00"))
			BColSum = CatsArray(ColIndex) + BColSum

			ColIndex = ColIndex + 1
		Loop

		If Not IsNothing(rs) Then
			If (rs.State = 1) Then
				rs.Close()
			End If
			rs = Nothing
		End If
		''''''''''''''

		myform.MSHFlexGrid1.FixedRows = 1


		' ColIndex equals j here, so the grand total shares the row of the period totals.
		myform.MSHFlexGrid1.set_TextMatrix(ColIndex + 1, 0, "GRAND TOTAL : ")
		myform.MSHFlexGrid1.Row = ColIndex + 1
		myform.MSHFlexGrid1.Col = 0
		myform.MSHFlexGrid1.CellBackColor = Color.Yellow

		myform.MSHFlexGrid1.set_TextMatrix(ColIndex + 1, RowCount - 2, Format(Val(BColSum), "########0.00"))

		myform.MSHFlexGrid1.Row = ColIndex + 1
		myform.MSHFlexGrid1.Col = RowCount - 2
		myform.MSHFlexGrid1.CellBackColor = Color.Yellow


		Call pmsCloseProcess(procId)

		' Logs the report title and at most the first 200 characters of the heading label.
		WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

		conn.Close()


		rs_TotalNew = Nothing
		rs = Nothing

		System.GC.Collect()
	End Sub

	''' <summary>
	''' Rebuilds the comma-separated code list from its parsed numbers, so only integers reach the
	''' IN clause. Parts that fail to parse are dropped, so " 12, x, +3" becomes "12,3".
	''' </summary>
	Private Function CompanyCodeList_07042021(ByVal codes As Object) As String
		Dim items As New System.Collections.Generic.List(Of String)
		For Each part As String In Convert.ToString(codes).Split(","c)
			Dim code As Long
			If Long.TryParse(part.Trim(), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, code) Then
				items.Add(code.ToString(System.Globalization.CultureInfo.InvariantCulture))
			End If
		Next
		Return String.Join(",", items.ToArray())
	End Function
		
End Class
