' Builds a month-by-month expense grid on the form. There is one column for each calendar month
' from cdt1's month through cdt2, followed by TOTAL and AVG/MONTH. One query sums voucher debits
' and credits per account group, party and voucher date for the chosen groups. The sorted rows are
' then walked once: each party gets a row of net amounts (debit minus credit) under a yellow group
' heading. Running column sums feed a bold TOTAL line for each group that has several parties, and
' a GRAND TOTAL line when several groups appear. A progress display is polled per record, and a
' user-log entry ends the run.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex
	
	Public Sub SK_ExpenseReport_NOV2009(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Sl As Integer, ByVal P_TName As String, ByVal LoginOperator As String)
		' With On Error Resume Next, any failing statement is skipped and the next one runs,
		' including a failed connection or query. The grid can therefore end up partly filled
		' instead of the sub stopping.
		On Error Resume Next
		Dim e As Object
		Dim k As New clsPmsErrorLog
		Dim Cn As New ADODB.Connection
		Cn.Open(constring)
		Dim Cdt3 As Date
		Dim A, B, C As Integer
		Dim p As Integer
		Dim TMonth As String
		Dim MT As String
		Dim L As String
		Dim PrevRow As Integer
		Dim TotalSubGroups As Integer
		Dim TotalGroups As Integer
		Dim currAcgroup As String
		Dim prevAcgroup As String
		Dim currParty As String
		Dim prevParty As String
		Dim currMonth As String
		Dim currDR As Double
		Dim currCR As Double
		Dim currAcNetAmt As Double
		Dim currColTotal As Double
		Dim AvgPerMonth As Double
		Dim u As String
		Dim Process As Integer
		Dim r1 As ADODB.Recordset = New ADODB.Recordset
		Dim totrows As Integer
		' Col_Adding holds the current group's running sums per grid column, and Col_total holds
		' the report-wide sums. Both are sized once the columns exist and keep their amounts as
		' two-decimal text that Val reads back.
		Dim Col_Adding() As Object
		Dim Col_total() As Object
		If e = 0 Then
			CType(myform, Object).Show()
		Else
			CType(myform, Object).Hide()
		End If
		CType(myform, Object).Label3.Font = New System.Drawing.Font(CType(myform, Object).Label3.Font.name.ToString, CType(myform, Object).Label3.Font.size, System.Drawing.FontStyle.Bold)
		CType(myform, Object).Label3.Text = "Monthly Expense Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		CType(myform, Object).Text = "|| Monthly Expense Report Accounts Special ||"
		' Column 0 carries group and party names; the month columns are appended after it.
		With CType(myform, Object).MSHFlexGrid1
			.Clear()
			.Rows = 2
			.set_Cols(1)
			.set_TextMatrix(0, 0, "GROUP / ACCOUNT NAME")
			.set_ColWidth(0, 4000)
			.set_ColAlignment(0, 1)
			.set_ColAlignmentFixed(0, 1)
		End With
		' Starting on the first of cdt1's month gives every touched month a column, so whole
		' calendar months are reported. Example: 15 Apr 2009 to 10 Jun 2009 gives APR 09, MAY 09
		' and JUN 09, because 1 Jun is still on or before 10 Jun.
		Cdt3 = DateSerial(Year(cdt1), Month(cdt1), 1)
		Dim Cdt4 As Date = cdt2
		A = 0
		Do While Cdt3 <= Cdt4
			
			TMonth = Format(Cdt3, "MMM yy")
			
			
			B = CType(myform, Object).MSHFlexGrid1.get_Cols()
			CType(myform, Object).MSHFlexGrid1.set_Cols(B + 1)
			CType(myform, Object).MSHFlexGrid1.set_TextMatrix(0, B, UCase(TMonth))
			CType(myform, Object).MSHFlexGrid1.set_ColWidth(B, 1500)
			CType(myform, Object).MSHFlexGrid1.set_ColAlignment(B, 7)
			CType(myform, Object).MSHFlexGrid1.set_ColAlignmentFixed(B, 7)

			' MT gathers the same month texts as a quoted list for the query's In clause, such as
			' 'Apr 09','May 09'. The query compares them with Access's own Format of each voucher
			' date, so both must produce the same text for a month's rows to be picked.
			If MT = "" Then
				MT = "'" & TMonth & "'"
			Else
				MT = MT & ",'" & TMonth & "'"
			End If
			
			A = A + 1
			Cdt3 = DateAdd("m", 1, Cdt3)
		Loop 
		' TOTAL ends up at Cols-2 and AVG/MONTH at Cols-1, and later code finds them by these
		' offsets; month columns run from 1 to Cols-3. In the three-month example Cols is 6:
		' months 1 to 3, TOTAL 4, AVG/MONTH 5.
		B = CType(myform, Object).MSHFlexGrid1.get_Cols()
		CType(myform, Object).MSHFlexGrid1.set_Cols(B + 1)
		CType(myform, Object).MSHFlexGrid1.set_TextMatrix(0, B, "TOTAL")
		CType(myform, Object).MSHFlexGrid1.set_ColWidth(B, 1500)
		CType(myform, Object).MSHFlexGrid1.set_ColAlignment(B, 7)
		CType(myform, Object).MSHFlexGrid1.set_ColAlignmentFixed(B, 7)


		B = CType(myform, Object).MSHFlexGrid1.get_Cols()
		CType(myform, Object).MSHFlexGrid1.set_Cols(B + 1)
		CType(myform, Object).MSHFlexGrid1.set_TextMatrix(0, B, "AVG/MONTH")
		CType(myform, Object).MSHFlexGrid1.set_ColWidth(B, 1500)
		CType(myform, Object).MSHFlexGrid1.set_ColAlignment(B, 7)
		CType(myform, Object).MSHFlexGrid1.set_ColAlignmentFixed(B, 7)

		A = CType(myform, Object).MSHFlexGrid1.get_Cols() - 1
		' Rows goes from 2 to 3 here and PrevRow becomes 1; the first group heading starts from
		' that value.
		CType(myform, Object).MSHFlexGrid1.Rows = CType(myform, Object).MSHFlexGrid1.Rows + 1
		
		PrevRow = PrevRow + 1
		
		r1 = Nothing
		r1 = New ADODB.Recordset
		' Grouping by the full voucher date rather than by month can give several rows per party
		' and month, and the loop adds each of them into the same cell. P_TName is placed inside
		' In (...) as given, so it must already be a quoted, comma-separated list of group names.
		' Ordering by group and then party keeps their rows together, which the change checks
		' below rely on.
		r1.Open("Select groupaccount.groupname As Acgroup," +
				"Party.Pname As Party ,Format(Voucherdetail.Mdate,'MMM YY') As VMonth," +
				"Sum(Voucherdetail.Dramount) As Dramount ," +
				"Sum(Voucherdetail.Cramount) As Cramount From (Voucherdetail INNER JOIN Party On Voucherdetail.Pcode = Party.Pcode)" +
				" INNER JOIN groupaccount On Party.accounttype = groupaccount.groupaccno Where " +
				"Format(Voucherdetail.Mdate,'MMM YY') In (" & MT & ") And groupaccount.groupname In (" & P_TName & ") Group BY groupaccount.groupname,Party.Pname,Voucherdetail.Mdate Order By groupaccount.groupname,Party.Pname,Voucherdetail.Mdate", Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified, -1)
		' A static cursor reports a real RecordCount. A count of zero leaves only the header and
		' the closing steps.
		totrows = r1.RecordCount

		L = CType(myform, Object).MSHFlexGrid1.get_Cols() - 1
		' Index 0 stays unused, so indexes 1 to L line up with grid columns.
		ReDim Col_Adding(CInt(L))
		ReDim Col_total(CInt(L))
		If totrows > 0 Then
			Dim totalRow As Integer

			Dim vno As Long
			Dim statusbar As String

			Do While Not r1.EOF
				totalRow = r1.AbsolutePosition

				vno = totalRow
				statusbar = "Expense Monthly Accounts Special From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
				' The first record opens the progress display. On each later record, a True from
				' pmsProcessStatus closes the recordset and connection and leaves at once. Total
				' lines, the log entry and the closing of the display are then skipped.
				If Val(vno) = 1 Then
					Process = pmsSetProcess("Please Wait !!! Preparing Report.....", statusbar)
				Else
					If pmsProcessStatus(Process, "") Then
						r1.Close()
						r1 = Nothing
						Cn.Close()
						Exit Sub
					End If
				End If

				statusbar = "Gathering Information....."
				currAcgroup = r1.Fields("Acgroup").value
				If currAcgroup <> prevAcgroup Then
					' The group TOTAL line needs two or more parties; with only one it would
					' repeat that party's row.
					If TotalSubGroups > 1 Then
						'//Total line is added if ac group is different
						PrevRow = CType(myform, Object).MSHFlexGrid1.Rows
						CType(myform, Object).MSHFlexGrid1.Rows = PrevRow + 1
						CType(myform, Object).MSHFlexGrid1.row = PrevRow
						CType(myform, Object).MSHFlexGrid1.col = 0
						CType(myform, Object).MSHFlexGrid1.cellfontbold = True
						CType(myform, Object).MSHFlexGrid1.set_TextMatrix(PrevRow, 0, "TOTAL : ")
						' Columns 1 to Cols-2 are the months plus TOTAL; AVG/MONTH is derived
						' instead of summed.
						For p = 1 To CType(myform, Object).MSHFlexGrid1.get_Cols() - 2
							CType(myform, Object).MSHFlexGrid1.row = PrevRow
							CType(myform, Object).MSHFlexGrid1.col = p
							CType(myform, Object).MSHFlexGrid1.cellfontbold = True
							CType(myform, Object).MSHFlexGrid1.set_TextMatrix(PrevRow, p, Format(Val(Col_Adding(p)), "########0.00"))
						Next

						A = 0
						Dim currColNo As Integer
						currColTotal = 0
						AvgPerMonth = 0
						currColNo = CType(myform, Object).MSHFlexGrid1.get_Cols() - 3
						p = 1
						' The average divides by the count of month columns, including months with
						' no entries. Example: 300, 0 and 600 give 900 / 3 = 300.00.
						Do While p <= currColNo
							currColTotal = Val(currColTotal) + Val(CType(myform, Object).MSHFlexGrid1.get_TextMatrix(PrevRow, p))
							A = A + 1
							p = p + 1
						Loop
						If Val(currColTotal) <> 0 Then
							AvgPerMonth = Val(currColTotal) / Val(A)
						End If

						C = CType(myform, Object).MSHFlexGrid1.get_Cols() - 1
						CType(myform, Object).MSHFlexGrid1.row = PrevRow
						CType(myform, Object).MSHFlexGrid1.col = C
						CType(myform, Object).MSHFlexGrid1.cellfontbold = True
						CType(myform, Object).MSHFlexGrid1.set_TextMatrix(PrevRow, C, Format(Val(AvgPerMonth), "########0.00"))
					End If
					
					' For the first group TotalSubGroups is 0 and PrevRow is still 1, so the grid
					' is cut back to 2 rows and the heading lands in row 2 below one blank row.
					' For later groups, one blank row is left after the previous group's last
					' line.
					If TotalSubGroups > 0 Then
						PrevRow = CType(myform, Object).MSHFlexGrid1.Rows
					End If
					'//Adding a new Row
					CType(myform, Object).MSHFlexGrid1.Rows = PrevRow + 1
					PrevRow = CType(myform, Object).MSHFlexGrid1.Rows
					CType(myform, Object).MSHFlexGrid1.Rows = PrevRow + 1
					CType(myform, Object).MSHFlexGrid1.set_TextMatrix(PrevRow, 0, r1.Fields("Acgroup").value)
					CType(myform, Object).MSHFlexGrid1.Row = PrevRow
					CType(myform, Object).MSHFlexGrid1.Col = 0
					CType(myform, Object).MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					' TotalSubGroups now counts the parties of the new group. prevParty is cleared
					' so that a party name also seen in the previous group still gets its own row.
					TotalSubGroups = 0
					TotalGroups = TotalGroups + 1
					currParty = ""
					prevParty = ""
					' Only the group sums restart; Col_total keeps running for the grand total.
					For p = 1 To CType(myform, Object).MSHFlexGrid1.get_Cols() - 1
						Col_Adding(p) = 0
					Next
				End If
				
				prevAcgroup = r1.Fields("Acgroup").value
				currParty = r1.Fields("Party").value
				' Each new party row is prefilled with 0.00, so empty months show zero and the
				' additions below start from a number.
				If currParty <> prevParty Then
					PrevRow = CType(myform, Object).MSHFlexGrid1.Rows
					CType(myform, Object).MSHFlexGrid1.Rows = PrevRow + 1
					CType(myform, Object).MSHFlexGrid1.set_TextMatrix(PrevRow, 0, r1.Fields("Party").value)
					TotalSubGroups = TotalSubGroups + 1
					For p = 1 To CType(myform, Object).MSHFlexGrid1.get_Cols() - 1
						CType(myform, Object).MSHFlexGrid1.set_TextMatrix(PrevRow, p, "0.00")
					Next
				End If
				prevParty = r1.Fields("Party").value
				
				If Not IsDBNull(r1.Fields("VMonth").value) Then
					currMonth = r1.Fields("VMonth").value
				Else
					currMonth = ""
				End If
				
				If Not IsDBNull(r1.Fields("Dramount").value) Then
					currDR = r1.Fields("Dramount").value
				Else
					currDR = 0
				End If
				
				If Not IsDBNull(r1.Fields("Cramount").value) Then
					currCR = r1.Fields("Cramount").value
				Else
					currCR = 0
				End If
				
				' Example: Dr 500 and Cr 120 give 380; a larger credit gives a negative figure.
				currAcNetAmt = Val(currDR) - Val(currCR)
				
				Dim totC As Integer
				Dim Xmonth As String
				' The voucher month is matched against the upper-cased headers. A row whose month
				' matches none, such as one with a null date, adds to no month cell but still
				' counts in TOTAL below.
				For p = 1 To CType(myform, Object).MSHFlexGrid1.get_Cols() - 1
					Xmonth = CType(myform, Object).MSHFlexGrid1.get_TextMatrix(0, p)
					If UCase(currMonth) = UCase(Xmonth) Then
						' The cell is added as a number and rewritten with "########0.00", which
						' has no thousands separator, so Val can read the whole value back on the
						' next addition.
						CType(myform, Object).MSHFlexGrid1.set_TextMatrix(PrevRow, p, Val(CType(myform, Object).MSHFlexGrid1.get_TextMatrix(PrevRow, p)) + Val(currAcNetAmt))
						CType(myform, Object).MSHFlexGrid1.set_TextMatrix(PrevRow, p, Format(Val(CType(myform, Object).MSHFlexGrid1.get_TextMatrix(PrevRow, p)), "########0.00"))
						Col_Adding(p) = Val(Col_Adding(p)) + Val(currAcNetAmt)
						Col_Adding(p) = Format(Val(Col_Adding(p)), "########0.00")
						Col_total(p) = Val(Col_total(p)) + Val(currAcNetAmt)
						Col_total(p) = Format(Val(Col_total(p)), "########0.00")
						Exit For
					End If
				Next

				
				C = CType(myform, Object).MSHFlexGrid1.get_Cols() - 2
				CType(myform, Object).MSHFlexGrid1.set_TextMatrix(PrevRow, C, Val(CType(myform, Object).MSHFlexGrid1.get_TextMatrix(PrevRow, C)) + Val(currAcNetAmt))
				CType(myform, Object).MSHFlexGrid1.set_TextMatrix(PrevRow, C, Format(Val(CType(myform, Object).MSHFlexGrid1.get_TextMatrix(PrevRow, C)), "########0.00"))
				Col_Adding(C) = Val(Col_Adding(C)) + Val(currAcNetAmt)
				Col_Adding(C) = Format(Val(Col_Adding(C)), "########0.00")
				Col_total(C) = Val(Col_total(C)) + Val(currAcNetAmt)
				Col_total(C) = Format(Val(Col_total(C)), "########0.00")
				
				A = 0
				currColTotal = 0
				AvgPerMonth = 0

				' The party's average is recomputed after each of its records from the month
				' cells, so the party's last record leaves the final value.
				totC = CType(myform, Object).MSHFlexGrid1.get_Cols() - 3
				p = 1
				Do While p <= totC
					currColTotal = Val(currColTotal) + Val(CType(myform, Object).MSHFlexGrid1.get_TextMatrix(PrevRow, p))
					A = A + 1
					p = p + 1
				Loop 
				
				If Val(currColTotal) <> 0 Then
					AvgPerMonth = Val(currColTotal) / Val(A)
				End If
				
				C = CType(myform, Object).MSHFlexGrid1.get_Cols() - 1
				CType(myform, Object).MSHFlexGrid1.set_TextMatrix(PrevRow, C, Format(Val(AvgPerMonth), "########0.00"))

				u = currAcgroup & "-" & currParty

				r1.MoveNext()
			Loop
			
			' The last group never meets a group change, so its TOTAL line is written here under
			' the same two-party rule.
			If TotalSubGroups > 1 Then
				'//Total line is added if ac group is different
				PrevRow = CType(myform, Object).MSHFlexGrid1.Rows
				CType(myform, Object).MSHFlexGrid1.Rows = PrevRow + 1
				CType(myform, Object).MSHFlexGrid1.Row = PrevRow
				CType(myform, Object).MSHFlexGrid1.Col = 0
				CType(myform, Object).MSHFlexGrid1.Cellfontbold = True
				CType(myform, Object).MSHFlexGrid1.set_TextMatrix(PrevRow, 0, "TOTAL : ")
				For p = 1 To CType(myform, Object).MSHFlexGrid1.get_Cols() - 2
					CType(myform, Object).MSHFlexGrid1.Row = PrevRow
					CType(myform, Object).MSHFlexGrid1.Col = p
					CType(myform, Object).MSHFlexGrid1.Cellfontbold = True
					CType(myform, Object).MSHFlexGrid1.set_TextMatrix(PrevRow, p, Format(Val(Col_Adding(p)), "########0.00"))
				Next

				A = 0
				currColTotal = 0
				AvgPerMonth = 0
				Dim totColNo As Integer
				totColNo = CType(myform, Object).MSHFlexGrid1.get_Cols() - 3
				p = 1
				
				Do While p <= totColNo
					currColTotal = Val(currColTotal) + Val(CType(myform, Object).MSHFlexGrid1.get_TextMatrix(PrevRow, p))
					A = A + 1
					p = p + 1
				Loop 
				If Val(currColTotal) <> 0 Then
					AvgPerMonth = Val(currColTotal) / Val(A)
				End If

				C = CType(myform, Object).MSHFlexGrid1.get_Cols() - 1
				CType(myform, Object).MSHFlexGrid1.Row = PrevRow
				CType(myform, Object).MSHFlexGrid1.Col = C
				CType(myform, Object).MSHFlexGrid1.Cellfontbold = True
				CType(myform, Object).MSHFlexGrid1.set_TextMatrix(PrevRow, C, Format(Val(AvgPerMonth), "########0.00"))
			End If

			' The grand total needs two or more groups. It skips one blank row, is marked yellow
			' rather than bold, and takes its sums from Col_total.
			If TotalGroups > 1 Then
				'//Grand total line
				PrevRow = CType(myform, Object).MSHFlexGrid1.Rows
				CType(myform, Object).MSHFlexGrid1.Rows = PrevRow + 1
				PrevRow = CType(myform, Object).MSHFlexGrid1.Rows
				CType(myform, Object).MSHFlexGrid1.Rows = PrevRow + 1
				CType(myform, Object).MSHFlexGrid1.Row = PrevRow
				CType(myform, Object).MSHFlexGrid1.Col = 0
				CType(myform, Object).MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
				CType(myform, Object).MSHFlexGrid1.set_TextMatrix(PrevRow, 0, "GRAND TOTAL : ")
				For p = 1 To CType(myform, Object).MSHFlexGrid1.get_Cols() - 2
					CType(myform, Object).MSHFlexGrid1.Row = PrevRow
					CType(myform, Object).MSHFlexGrid1.Col = p
					CType(myform, Object).MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					CType(myform, Object).MSHFlexGrid1.set_TextMatrix(PrevRow, p, Format(Val(Col_total(p)), "########0.00"))
				Next

				A = 0
				currColTotal = 0
				AvgPerMonth = 0
				For p = 1 To CType(myform, Object).MSHFlexGrid1.get_Cols() - 3
					currColTotal = Val(currColTotal) + Val(CType(myform, Object).MSHFlexGrid1.get_TextMatrix(PrevRow, p))
					A = A + 1
				Next
				If Val(currColTotal) <> 0 Then
					AvgPerMonth = Val(currColTotal) / Val(A)
				End If

				C = CType(myform, Object).MSHFlexGrid1.get_Cols() - 1
				CType(myform, Object).MSHFlexGrid1.Row = PrevRow
				CType(myform, Object).MSHFlexGrid1.Col = C
				CType(myform, Object).MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
				CType(myform, Object).MSHFlexGrid1.set_TextMatrix(PrevRow, C, Format(Val(AvgPerMonth), "########0.00"))
			End If
		End If
		If Not IsNothing(r1) Then
			If r1.State = 1 Then r1.Close()
			r1 = Nothing
		End If
		' With no month columns, which happens when cdt2 falls before the first of cdt1's month,
		' only name, TOTAL and AVG/MONTH remain, and the last of these is dropped.
		If CType(myform, Object).MSHFlexGrid1.get_Cols() <= 3 Then CType(myform, Object).MSHFlexGrid1.set_Cols(CType(myform, Object).MSHFlexGrid1.get_Cols() - 1)
		' A spare bottom row is added, row 0 is fixed as the header, and the current cell moves to
		' the first data cell.
		CType(myform, Object).MSHFlexGrid1.Rows = CType(myform, Object).MSHFlexGrid1.Rows + 1
		CType(myform, Object).MSHFlexGrid1.FixedRows = 1
		CType(myform, Object).MSHFlexGrid1.Row = 1
		CType(myform, Object).MSHFlexGrid1.Col = 0
		' The log entry takes the form caption and at most the first 200 characters of the heading
		' label.
		WriteUserlog(CType(myform, Object).Text, Mid(CType(myform, Object).Label3.Text, 1, 200), constring, LoginOperator)

		pmsCloseProcess(Process)

		Cn.Close()
		r1 = Nothing
		GC.Collect()
	End Sub
End Class
