' Works out the interest owed on an invoice amount up to the cut-off date cdt2, taking account of
' the payments applied against it, and writes a row-by-row breakdown into the form's MSHFlexGrid1.
' It reads the invoice's adjustvalue rows, builds one union query over receipts, journals and
' credit notes to get each payment's date, and walks the payments in date order, charging interest
' on the running principal for each gap. A last stretch up to cdt2 is then added, followed by an
' optional "Due Amt Till" subtotal row and a bold total row. New rows subtract from column 5 of
' the row above, so the grid must already end with a row holding the opening balance. The result
' is the paid total, the balance and the interest joined by "::".
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Math
Partial Public Class EvneVex
	Public Function RG_ShowPaymentinterest(ByVal myform As Object, ByVal invno As String, ByVal cdt2 As Date, ByVal duedate As Date, ByVal P_Amt As Double, ByVal in_rate As Double, ByVal INTEREST_TYPE As Integer, ByVal constring As String, ByVal tp As Integer, ByVal pamt As Double) As String
		'calculates and displays credit interest details of Payed amount
		'one paying details as colection of various payment details
		'returns interest balance to pay
		'if INTEREST_TYPE =1 then simple interest
		'else if INTEREST_TYPE=0 then compound interest


		On Error Resume Next
		Dim obj As New clsPmsErrorLog
		Dim vobjcon As New ADODB.Connection
		vobjcon.Open(constring)
		Dim P_Bamt As Double
		Dim tinterest As Double
		Dim Pdate As Date
		Dim svrcount As Integer
		Dim drow As Integer
		Dim pdays As Integer
		Dim tminus As Integer
		Dim dcnt As Integer
		Dim pstr As String
		Dim fromno As String
		Dim fqry As String
		Dim pinterest As Double
		Dim pinamt As Double
		Dim tpint As Double
		Dim rs As New ADODB.Recordset
		Dim rsadjust As New ADODB.Recordset
		Dim rstotamount As Double
		Dim totaldays As Double
		Dim mndate As String
		P_Bamt = P_Amt 'purchase amt

		If Not IsDBNull(duedate) Then
			mndate = Format(duedate, "MM/dd/yy")
		End If

		' Selects every adjustment that settled this invoice (tono) for document type tp. Each row
		' points through fromno to the paying document.
		pstr = "SELECT adjustvalue.* FROM adjustvalue WHERE ucase(totype) in ('Distribution','transferout','Opening','Journal') and tono ='" & Replace(invno, "'", "''") & "' and type=" & tp & ""


		rs = Nothing
		rs = New ADODB.Recordset
		' A static cursor is used so that RecordCount returns the real number of rows and the > 0
		' test below works.
		rs.Open(pstr, vobjcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

		If rs.RecordCount > 0 Then
			rs.MoveFirst()
			pstr = ""
			While Not rs.EOF
				fromno = rs.Fields("fromno").Value
				pinamt = rs.Fields("amount").Value

				' The adjustment type selects the source table: 15 is read from money with an
				' "MRT-" prefix, 20 from journal with "JRL-", and 3 from credit with "CDT-". The
				' adjusted amount is inlined as a literal, so each branch yields the same four
				' columns for the union.
				If rs.Fields("type").Value = 15 Then

					' Opening adjustments skip the date filter. The other branches keep only
					' documents dated on or after the due date.
					If rs.Fields("totype").Value = "Opening" Then
						fqry = "select " & pinamt & " as amount ,[money].mdate as mdate, 'MRT-' + [money].mno as mno,[money].mno as mno2  from [money] where money.mno='" & Replace(fromno, "'", "''") & "' "
					Else
						fqry = "select " & pinamt & " as amount ,[money].mdate as mdate, 'MRT-' + [money].mno as mno,[money].mno as mno2  from [money] where money.mno='" & Replace(fromno, "'", "''") & "' and mdate >= #" & mndate & "#"

					End If

				ElseIf rs.Fields("type").Value = 20 Then
					fqry = "select " & pinamt & " as amount,journal.mdate as mdate, 'JRL-' + journal.mno as mno,journal.mno as mno2 from journal where journal.mno ='" & Replace(fromno, "'", "''") & "'and mdate >= #" & mndate & "#"

				ElseIf rs.Fields("type").Value = 3 Then
					fqry = "select " & pinamt & " as amount,credit.creditdate as mdate, 'CDT-' + credit.creditno as mno,credit.creditno as mno2 from credit where credit.creditno ='" & Replace(fromno, "'", "''") & "'and creditdate >= #" & mndate & "#"

				End If

				If pstr = "" Then
					pstr = fqry
				Else
					pstr = pstr & " union all " & fqry
				End If
				rs.MoveNext()
			End While

			rsadjust = Nothing
			rsadjust = New ADODB.Recordset
			' Sorting the union by date, then by number, gives the chronological order that the
			' per-period interest below depends on.
			rsadjust.Open(pstr & " order by mdate,mno ", vobjcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			svrcount = rsadjust.RecordCount
			' The paid total starts from the pamt argument, and each adjusted amount is added to
			' it in the loop.
			rstotamount = pamt
			'here the grid is filled with the loop......so no need of writing here
			If rsadjust.RecordCount > 0 Then
				While Not rsadjust.EOF
					If Not IsDBNull(duedate) Then
						Pdate = duedate
					End If
					' Columns run from 4: amount, balance, document no, date, days, rate, interest
					' (4 to 10).
					dcnt = 4

					drow = myform.MSHFlexGrid1.Rows
					myform.MSHFlexGrid1.Rows = drow + 1
					myform.MSHFlexGrid1.set_TextMatrix(drow, dcnt, Format(rsadjust.Fields("amount").Value, "##########0.00"))
					dcnt = dcnt + 1
					' Balance = previous row's column 5 minus this payment. For example, 10000.00
					' above and a 4000 payment gives 6000.00.
					myform.MSHFlexGrid1.set_TextMatrix(drow, dcnt, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(drow - 1, dcnt)) - rsadjust.Fields("amount").Value, "##########0.00"))
					dcnt = dcnt + 1
					myform.MSHFlexGrid1.set_TextMatrix(drow, dcnt, rsadjust.Fields("mno").Value)
					dcnt = dcnt + 1
					myform.MSHFlexGrid1.set_TextMatrix(drow, dcnt, Format(rsadjust.Fields("mdate").Value, "dd/MM/yy"))
					dcnt = dcnt + 1
					If Pdate <> "12:00:00 AM" And (Not IsDBNull(duedate)) Then
						myform.MSHFlexGrid1.set_TextMatrix(drow, dcnt, DateDiff("d", Pdate, Format(rsadjust.Fields("mdate").Value, "dd/MM/yy")))
						dcnt = dcnt + 1
					Else
						myform.MSHFlexGrid1.set_TextMatrix(drow, dcnt, 0)
						dcnt = dcnt + 1
					End If

					myform.MSHFlexGrid1.set_TextMatrix(drow, dcnt, in_rate & "%")
					dcnt = dcnt + 1

					' A due date equal to the default Date value is treated as unset, so no days
					' are charged.
					If duedate = CDate("12:00:00 AM") Then
						pdays = 0
					Else
						pdays = DateDiff("d", duedate, rsadjust.Fields("mdate").Value)
					End If


					'If we concider n number of days or month as 1 then compound interest is pamt*[(1+r)^t-1] here t in no of days or month
					'divided bye 365

					pinterest = P_Amt * in_rate * (pdays / 365) / 100

					' Type 1 only reduces the principal by the payment. Otherwise the period's
					' interest is added to the principal first, so it earns interest in later
					' periods.
					If INTEREST_TYPE = 1 Then
						P_Amt = P_Amt - rsadjust.Fields("amount").Value
					Else
						P_Amt = P_Amt + pinterest - rsadjust.Fields("amount").Value
					End If
					tinterest = tinterest + pinterest
					myform.MSHFlexGrid1.set_TextMatrix(drow, dcnt, Format(pinterest, "######0.00"))
					dcnt = dcnt + 1
					rstotamount = rstotamount + rsadjust.Fields("amount").Value
					If Pdate <> "12:00:00 AM" And (Not IsDBNull(duedate)) Then
						totaldays = totaldays + DateDiff("d", Pdate, rsadjust.Fields("mdate").Value)
					Else
						totaldays = totaldays + 0
					End If

					' The next gap is measured from this payment's date. Pdate picks this value up
					' at the top of the loop, so the days column shows the days since the previous
					' payment.
					duedate = rsadjust.Fields("mdate").Value
					rsadjust.MoveNext()
				End While
			End If

			' The last stretch runs from the final receipt, or the due date when there is none, to
			' cdt2. Its days and interest are kept in tminus and tpint for the subtotal row and the
			' totals.
			pdays = DateDiff("d", duedate, cdt2)
			tminus = 0
			tminus = pdays
			totaldays = totaldays + pdays
			tpint = 0
			' The same simple-rate formula, applied to whatever principal is left after the last
			' payment.
			pinterest = P_Amt * in_rate * (pdays / 365) / 100
			tpint = pinterest
			If INTEREST_TYPE = 1 Then
				P_Amt = P_Amt 'pay amount-duration in the month
			Else
				P_Amt = P_Amt + pinterest
			End If

			tinterest = tinterest + pinterest

			If Not IsNothing(rsadjust) Then
				If rsadjust.State = ObjectStateEnum.adStateOpen Then
					rsadjust.Close()
				End If
				rsadjust = Nothing
			End If
			pinterest = tinterest
		Else

			' With no adjustments, the whole period from the due date to cdt2 is charged in one
			' go, and the result is written into the grid's existing last row.
			If duedate <> CDate("12:00:00 AM") Then
				pdays = DateDiff("d", duedate, cdt2)
			Else
				pdays = 0
			End If
			If INTEREST_TYPE = 1 Then
				pinterest = pinterest + P_Amt * in_rate * (pdays / 365) / 100
			Else
				' Compounded yearly over a fractional number of years. For example, 10000 at 18%
				' for 73 days gives 10000 × (1.18^0.2 − 1) ≈ 336.6.
				pinterest = pinterest + P_Amt * ((1 + in_rate / 100) ^ (pdays / 365) - 1)
			End If
			drow = myform.MSHFlexGrid1.Rows - 1

			myform.MSHFlexGrid1.set_TextMatrix(drow, 4, "0.00")
			myform.MSHFlexGrid1.set_TextMatrix(drow, 5, Format(P_Bamt, "#######0.00"))
			myform.MSHFlexGrid1.set_TextMatrix(drow, 8, pdays)
			myform.MSHFlexGrid1.set_TextMatrix(drow, 9, in_rate & "%")
			myform.MSHFlexGrid1.set_TextMatrix(drow, 10, Format(pinterest, "#######0.00"))
		End If


		' The subtotal row is added only when the last row shows a positive paid amount and a
		' positive balance still owed. It repeats that balance and shows the days and interest of
		' the final stretch.
		If Val(myform.MSHFlexGrid1.get_TextMatrix(drow, 4)) > 0 Then
			If Val(myform.MSHFlexGrid1.get_TextMatrix(drow, 5)) > 0 Then

				'Till due total
				drow = myform.MSHFlexGrid1.Rows
				myform.MSHFlexGrid1.Rows = drow + 1
				myform.MSHFlexGrid1.set_TextMatrix(drow, 2, "Due Amt Till : " & cdt2)


				myform.MSHFlexGrid1.set_TextMatrix(drow, 5, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(drow - 1, 5)), "########0.00"))
				myform.MSHFlexGrid1.set_TextMatrix(drow, 7, cdt2)
				myform.MSHFlexGrid1.set_TextMatrix(drow, 8, tminus)

				myform.MSHFlexGrid1.set_TextMatrix(drow, 10, Format(tpint, "#######0.00"))
			End If
		End If

		'Total
		drow = myform.MSHFlexGrid1.Rows
		myform.MSHFlexGrid1.Rows = drow + 1
		myform.MSHFlexGrid1.Col = 2
		myform.MSHFlexGrid1.Row = drow
		myform.MSHFlexGrid1.CellFontBold = True
		myform.MSHFlexGrid1.CellFontItalic = True
		myform.MSHFlexGrid1.set_TextMatrix(drow, 2, "Intrest Amt On " & Format(cdt2, "dd/MM/yy"))

		myform.MSHFlexGrid1.Col = 4
		myform.MSHFlexGrid1.Row = drow
		myform.MSHFlexGrid1.CellFontBold = True
		myform.MSHFlexGrid1.CellFontItalic = True
		myform.MSHFlexGrid1.set_TextMatrix(drow, 4, Format(rstotamount, "########0.00"))

		myform.MSHFlexGrid1.Col = 5
		myform.MSHFlexGrid1.Row = drow
		myform.MSHFlexGrid1.CellFontBold = True
		myform.MSHFlexGrid1.CellFontItalic = True
		myform.MSHFlexGrid1.set_TextMatrix(drow, 5, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(drow - 1, 5)), "########0.00"))

		myform.MSHFlexGrid1.Col = 8
		myform.MSHFlexGrid1.Row = drow
		myform.MSHFlexGrid1.CellFontBold = True
		myform.MSHFlexGrid1.CellFontItalic = True
		' When the balance above is zero or negative, the final stretch's days (tminus) are left
		' out of the total days.
		If Val(myform.MSHFlexGrid1.get_TextMatrix(drow - 1, 5)) > 0 Then
			myform.MSHFlexGrid1.set_TextMatrix(drow, 8, totaldays)
		Else
			myform.MSHFlexGrid1.set_TextMatrix(drow, 8, totaldays - tminus)

		End If

		myform.MSHFlexGrid1.Col = 10
		myform.MSHFlexGrid1.Row = drow
		myform.MSHFlexGrid1.CellFontBold = True
		myform.MSHFlexGrid1.CellFontItalic = True
		If Val(myform.MSHFlexGrid1.get_TextMatrix(drow - 1, 5)) > 0 Then

			myform.MSHFlexGrid1.set_TextMatrix(drow, 10, Format(pinterest, "#######0.00"))
		Else
			' In the same case, the final stretch's interest is also taken back out, so only
			' interest accrued up to the last payment is reported.
			pinterest = pinterest - tpint
			myform.MSHFlexGrid1.set_TextMatrix(drow, 10, Format(pinterest, "#######0.00"))
		End If

		If vobjcon.State = 1 Then
			vobjcon.Close()
		End If
		' For example, "4000::6000::402.5" means 4000 paid, 6000 balance and 402.5 interest.
		RG_ShowPaymentinterest = rstotamount & "::" & Val(myform.MSHFlexGrid1.get_TextMatrix(drow, 5)) & "::" & pinterest
		WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
	End Function
End Class
