' Builds a due-date interest grid for purchases, transfers-in or both on the supplied form,
' showing a progress display that can end the run early. One query, chosen by qtype, returns rows
' sorted by party name, date and number. A single pass over them writes a party header on each
' name change, a detail row for each record whose party rate is positive, and a subtotal per
' party, followed by a grand total. Interest and total due come from nk_RetuRNPURINST, and the
' other money columns are derived from those two and the gross. A completed run writes a user-log
' entry and then closes the progress display.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports ADODB
Partial Public Class EvneVex
	
	Public Sub NK_interest_PURCHASE(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal P_TPROD1 As String, ByVal INTEREST_TYPE As Integer, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
		On Error Resume Next
		Dim g As New clsPmsErrorLog

		Dim DSJRec As New ADODB.Connection
		DSJRec.Open(constring)

		Dim pcnt, j As Integer
		Dim v_Row As Integer
		Dim stxt As String
		Dim tgrand As Double
		Dim trategross1, tinst1 As Double
		Dim trate As Double
		Dim ttot As Integer
		Dim ttot1 As Double
		Dim grand_GROSS, totgrand, totaltrate, tottpqty, trateinst As Double
		Dim mvocamt, mvocamt1 As Double
		Dim tcnt As Long
		Dim pk_Value As Integer
		Dim rsRep As ADODB.Recordset = New ADODB.Recordset
		Dim sptr As String
		Dim tmptot_BALDUE As Double
		Dim tmppname, tmpprevpname As String
		Dim inst_amt As Double
		Dim pbal_int As Double
		Dim pros As Integer
		Dim rcnt1 As Long
		Dim tmpPROC As String
		Dim CNT2 As Long

		' LetterFormat 0 shows the form while the grid fills and any other value hides it. Either
		' way, the form is shown again at the end of a completed run.
		If LetterFormat = 0 Then
			myform.Show()
		Else
			myform.Hide()
		End If
		myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
		myform.Text = "|| Party Wise Due Date Interest (Accounts Special) ||"
		' Both branches set the same label text, so h_cdt1 does not change what is shown. All
		' dates here use a two-digit year.
		If cdt1 = h_cdt1 Then
			myform.Label3.Text = "Company Wise Due Date Interest From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "   AS ON : " & Format(Date.Today, "dd/MM/yy")
		Else
			myform.Label3.Text = "Company Wise Due Date Interest From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & "   AS ON : " & Format(Date.Today, "dd/MM/yy")
		End If

		' Row 0 holds the headers and row 1 stays blank, so v_Row starts at 2. Each write ends
		' with Rows+1 and v_Row+1, so the row about to be written always exists.
		myform.MSHFlexGrid1.Rows = 3
		myform.MSHFlexGrid1.fixedrows = 1

		myform.MSHFlexGrid1.set_Cols(9)

		j = 0

		'SNO
		myform.MSHFlexGrid1.set_TextMatrix(0, j, "SNO")
		myform.MSHFlexGrid1.set_ColWidth(j, 1000)
		myform.MSHFlexGrid1.set_ColAlignment(j, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
		j = j + 1
		'S DATE
		myform.MSHFlexGrid1.set_TextMatrix(0, j, "S DATE")
		myform.MSHFlexGrid1.set_ColWidth(j, 1100)
		myform.MSHFlexGrid1.set_ColAlignment(j, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
		j = j + 1
		'DUE DATE
		myform.MSHFlexGrid1.set_TextMatrix(0, j, "DUE DATE")
		myform.MSHFlexGrid1.set_ColWidth(j, 2000)
		myform.MSHFlexGrid1.set_ColAlignment(j, 1)
		myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 1)
		j = j + 1
		'AMT
		myform.MSHFlexGrid1.set_TextMatrix(0, j, "AMT")
		myform.MSHFlexGrid1.set_ColWidth(j, 1600)
		myform.MSHFlexGrid1.set_ColAlignment(j, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(j, 7)
		j = j + 1
		'PAID
		myform.MSHFlexGrid1.set_TextMatrix(0, j, "PAID")
		myform.MSHFlexGrid1.set_ColWidth(j, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(j, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(j, 7)
		j = j + 1
		'BALANCE
		myform.MSHFlexGrid1.set_TextMatrix(0, j, "BALANCE")
		myform.MSHFlexGrid1.set_ColWidth(j, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(j, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(j, 7)
		j = j + 1
		'INST RATE
		myform.MSHFlexGrid1.set_TextMatrix(0, j, "INST RATE")
		myform.MSHFlexGrid1.set_ColWidth(j, 1300)
		myform.MSHFlexGrid1.set_ColAlignment(j, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(j, 7)
		j = j + 1
		'INST AMT
		myform.MSHFlexGrid1.set_TextMatrix(0, j, "INST AMT")
		myform.MSHFlexGrid1.set_ColWidth(j, 1500)
		myform.MSHFlexGrid1.set_ColAlignment(j, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(j, 7)
		j = j + 1
		'TOTAL DUE AMT
		myform.MSHFlexGrid1.set_TextMatrix(0, j, "TOTAL DUE AMT")
		myform.MSHFlexGrid1.set_ColWidth(j, 1800)
		myform.MSHFlexGrid1.set_ColAlignment(j, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(j, 7)

		j = j + 1

		j = 0

		v_Row = 2

		' qtype 1 reads purchases, 2 reads transfers-in and 3 reads both through UNION; any other
		' value leaves stxt empty. Only the transfer-in part filters by the P_TPROD1 code list, so
		' purchase rows come from every party. None of these queries compares gross with paid, so
		' fully paid records also get rows when the party rate is positive.
		If qtype = 1 Then
			stxt = "SELECT PURCHASE.sno AS INVNO, PURCHASE.sdate AS INVDATE, PURCHASE.duedate AS DUEDATE, PURCHASE.gross AS GROSS, PURCHASE.paid AS PAID, party.pname, party.address1, party.city, party.interestrate AS INTRATE FROM PURCHASE LEFT JOIN party ON party.pcode=PURCHASE.pcode WHERE PURCHASE.invoicetype<>1 AND purchase.duedate BETWEEN # " & p_Dt1 & "# and # " & p_Dt2 & "# ORDER BY PARTY.PNAME,PURCHASE.SDATE,PURCHASE.SNO"
		ElseIf qtype = 2 Then
			stxt = "SELECT TRANSFERIN.SNO AS INVNO,TRANSFERIN.Sdate AS INVDATE,TRANSFERIN.duedate AS DUEDATE,TRANSFERIN.gross AS GROSS,TRANSFERIN.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE FROM (TRANSFERIN LEFT JOIN party ON party.pcode=TRANSFERIN.pcode) " & _
			   "WHERE  PARTY.PCODE IN(" & P_TPROD1 & ")AND TRANSFERIN.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferIN.invoicetype<>1 ORDER BY PARTY.PNAME,TRANSFERIN.SDATE,TRANSFERin.Sno"
		ElseIf qtype = 3 Then
			stxt = "SELECT PURCHASE.sno AS INVNO, PURCHASE.sdate AS INVDATE, PURCHASE.duedate AS DUEDATE, PURCHASE.gross AS GROSS, PURCHASE.paid AS PAID, party.pname, party.address1, party.city, party.interestrate AS INTRATE FROM PURCHASE LEFT JOIN party ON party.pcode=PURCHASE.pcode WHERE PURCHASE.invoicetype<>1 AND purchase.duedate BETWEEN # " & p_Dt1 & "# and # " & p_Dt2 & "# "
			' The single ORDER BY at the end sorts the combined rows by PNAME, INVDATE and invno.
			' The party grouping below depends on that order.
			stxt = stxt & " UNION SELECT TRANSFERIN.SNO AS INVNO,TRANSFERIN.Sdate AS INVDATE,TRANSFERIN.duedate AS DUEDATE,TRANSFERIN.gross AS GROSS,TRANSFERIN.paid AS PAID,party.pname,party.address1,party.city,party.interestrate AS INTRATE FROM (TRANSFERIN LEFT JOIN party ON party.pcode=TRANSFERIN.pcode) " & _
			  "WHERE  PARTY.PCODE IN(" & P_TPROD1 & ")AND TRANSFERIN.DUEDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and transferIN.invoicetype<>1 ORDER BY PNAME,INVDATE,invno"
		End If
		rsRep = Nothing
		rsRep = New ADODB.Recordset
		' A static cursor supplies the real RecordCount and the AbsolutePosition that drives the
		' progress display.
		rsRep.Open(stxt, DSJRec, ADODB.CursorTypeEnum.adOpenStatic)

		sptr = "Interest On Due Date From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		If rsRep.RecordCount > 0 Then
			rsRep.MoveFirst()
			rcnt1 = rsRep.RecordCount
			Do While Not rsRep.EOF
				' AbsolutePosition is 1 on the first record, which starts the progress display,
				' and pmsProcessStatus is polled on every later record. A True result closes the
				' recordset and connection and leaves at once, which skips the user log and
				' pmsCloseProcess.
				pk_Value = rsRep.AbsolutePosition
				CNT2 = pk_Value

				sptr = "Company Wise Due Date Interest From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

				If Val(CNT2) = 1 Then
					pros = pmsSetProcess("Please Wait !!! Preparing Report.....", sptr)
				Else
					If pmsProcessStatus(pros, "") Then
						rsRep.Close()
						rsRep = Nothing
						DSJRec.Close()
						Exit Sub
					End If
				End If


				tmpPROC = "Gathering Information....."

				tmppname = rsRep.Fields("PNAME").Value
				' This name comparison is case-sensitive, so names that differ only in case start
				' separate groups. A bold subtotal row is written only if the previous party
				' produced at least one detail row, and its sums are then added into the grand
				' totals and reset.
				If tmppname <> tmpprevpname Then

					If pcnt > 0 Then
						myform.MSHFlexGrid1.row = v_Row
						myform.MSHFlexGrid1.col = 2
						myform.MSHFlexGrid1.cellfontbold = True
						myform.MSHFlexGrid1.set_TextMatrix(v_Row, 2, "TOTAL : " & CStr(Val(pcnt)))

						myform.MSHFlexGrid1.row = v_Row
						myform.MSHFlexGrid1.col = 3
						myform.MSHFlexGrid1.cellfontbold = True
						myform.MSHFlexGrid1.set_TextMatrix(v_Row, 3, Format(mvocamt, "#######0.00"))

						myform.MSHFlexGrid1.row = v_Row
						myform.MSHFlexGrid1.col = 4
						myform.MSHFlexGrid1.cellfontbold = True
						myform.MSHFlexGrid1.set_TextMatrix(v_Row, 4, Format(mvocamt1, "#######0.00"))

						myform.MSHFlexGrid1.row = v_Row
						myform.MSHFlexGrid1.col = 5
						myform.MSHFlexGrid1.cellfontbold = True
						myform.MSHFlexGrid1.set_TextMatrix(v_Row, 5, Format(tgrand, "#######0.00"))

						myform.MSHFlexGrid1.row = v_Row
						myform.MSHFlexGrid1.col = 7
						myform.MSHFlexGrid1.cellfontbold = True
						myform.MSHFlexGrid1.set_TextMatrix(v_Row, 7, Format(trategross1, "#######0.00"))

						myform.MSHFlexGrid1.row = v_Row
						myform.MSHFlexGrid1.col = 8
						myform.MSHFlexGrid1.cellfontbold = True
						myform.MSHFlexGrid1.set_TextMatrix(v_Row, 8, Format(tinst1, "#######0.00"))

						myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
						v_Row = v_Row + 1
					End If

					ttot = ttot + pcnt
					grand_GROSS = grand_GROSS + mvocamt
					totgrand = totgrand + mvocamt1
					totaltrate = totaltrate + tgrand
					tottpqty = tottpqty + trategross1
					trateinst = trateinst + tinst1

					pcnt = 0
					mvocamt = 0
					mvocamt1 = 0

					tgrand = 0
					trategross1 = 0
					tinst1 = 0

					' A party with a positive rate gets a header in column 2: its name on a yellow
					' cell, then its address and city in bold, each on its own row. j is advanced
					' here but is reset to 0 before the detail row is written.
					If rsRep.Fields("intrate").Value > 0 Then
						myform.MSHFlexGrid1.Row = v_Row
						myform.MSHFlexGrid1.Col = 2
						myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
						myform.MSHFlexGrid1.set_TextMatrix(v_Row, 2, rsRep.Fields("PNAME").Value)

						j = j + 1
						myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
						v_Row = v_Row + 1

						myform.MSHFlexGrid1.Row = v_Row
						myform.MSHFlexGrid1.Col = 2
						myform.MSHFlexGrid1.cellfontbold = True
						myform.MSHFlexGrid1.set_TextMatrix(v_Row, 2, rsRep.Fields("ADDRESS1").Value)

						j = j + 1
						myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
						v_Row = v_Row + 1

						myform.MSHFlexGrid1.Row = v_Row
						myform.MSHFlexGrid1.Col = 2
						myform.MSHFlexGrid1.cellfontbold = True
						myform.MSHFlexGrid1.set_TextMatrix(v_Row, 2, rsRep.Fields("CITY").Value)

						j = j + 1
						myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
						v_Row = v_Row + 1
					End If

				End If
				tmpprevpname = rsRep.Fields("PNAME").Value

				j = 0
				pbal_int = 0
				inst_amt = 0
				tcnt = 0
				tmptot_BALDUE = 0

				inst_amt = Val(rsRep.Fields("GROSS").Value)

				' A rate of zero or less skips the record completely: no row, no count and no
				' totals.
				trate = rsRep.Fields("intrate").Value
				ttot1 = 0

				If trate > 0 Then

					' ttot1 is set to 0 just before this call and read afterwards as the total
					' due, while the return value is taken as the interest. The helper is given
					' ADOStrcnn rather than this routine's constring, and cdt2 as the as-of date.
					pbal_int = nk_RetuRNPURINST(rsRep.Fields("INVNO").Value, cdt2, rsRep.Fields("DUEDATE").Value, inst_amt, trate, INTEREST_TYPE, ttot1, ADOStrcnn)

					myform.MSHFlexGrid1.set_TextMatrix(v_Row, j, rsRep.Fields("INVNO").Value)
					j = j + 1

					'S DATE
					myform.MSHFlexGrid1.set_TextMatrix(v_Row, j, Format(rsRep.Fields("INVDATE").Value, "dd/MM/yy"))
					j = j + 1

					'DUE DATE
					myform.MSHFlexGrid1.set_TextMatrix(v_Row, j, Format(rsRep.Fields("DUEDATE").Value, "dd/MM/yy"))
					j = j + 1

					'AMT
					myform.MSHFlexGrid1.set_TextMatrix(v_Row, j, Format(rsRep.Fields("GROSS").Value, "##########0.00"))
					j = j + 1

					'PAID 
					inst_amt = Val(ttot1 - pbal_int)
					myform.MSHFlexGrid1.set_TextMatrix(v_Row, j, Format(rsRep.Fields("gross").Value - Val(inst_amt), "###########0.00"))
					j = j + 1

					'BALANCE
					myform.MSHFlexGrid1.set_TextMatrix(v_Row, j, Format(Val(ttot1 - pbal_int), "###########0.00"))
					j = j + 1

					'INST RATE
					myform.MSHFlexGrid1.set_TextMatrix(v_Row, j, rsRep.Fields("INTRATE").Value & "%")
					j = j + 1

					tmptot_BALDUE = ttot1
					'INST AMT
					myform.MSHFlexGrid1.set_TextMatrix(v_Row, j, Format(pbal_int, "##########0.00"))
					j = j + 1

					'TOTAL DUE AMT 
					myform.MSHFlexGrid1.set_TextMatrix(v_Row, j, Format(tmptot_BALDUE, "##########0.00"))
					j = j + 1

					' Party sums follow the columns: gross to column 3, derived paid to column 4,
					' balance to column 5, interest to column 7 and total due to column 8. pcnt
					' counts detail rows and decides whether a subtotal is written.
					mvocamt = mvocamt + rsRep.Fields("GROSS").Value

					mvocamt1 = mvocamt1 + (rsRep.Fields("gross").Value - Val(inst_amt))

					tgrand = tgrand + inst_amt
					trategross1 = trategross1 + pbal_int
					tinst1 = tinst1 + tmptot_BALDUE

					pcnt = pcnt + 1

					myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

					v_Row = v_Row + 1
				End If
				rsRep.MoveNext()
			Loop

			' The last party is never followed by a name change, so its subtotal and its roll-up
			' into the grand totals happen here after the loop.
			If pcnt > 0 Then
				myform.MSHFlexGrid1.row = v_Row
				myform.MSHFlexGrid1.col = 2
				myform.MSHFlexGrid1.cellfontbold = True
				myform.MSHFlexGrid1.set_TextMatrix(v_Row, 2, "TOTAL : " & CStr(Val(pcnt)))

				myform.MSHFlexGrid1.row = v_Row
				myform.MSHFlexGrid1.col = 3
				myform.MSHFlexGrid1.cellfontbold = True
				myform.MSHFlexGrid1.set_TextMatrix(v_Row, 3, Format(mvocamt, "#######0.00"))

				myform.MSHFlexGrid1.row = v_Row
				myform.MSHFlexGrid1.col = 4
				myform.MSHFlexGrid1.cellfontbold = True
				myform.MSHFlexGrid1.set_TextMatrix(v_Row, 4, Format(mvocamt1, "#######0.00"))

				myform.MSHFlexGrid1.row = v_Row
				myform.MSHFlexGrid1.col = 5
				myform.MSHFlexGrid1.cellfontbold = True
				myform.MSHFlexGrid1.set_TextMatrix(v_Row, 5, Format(tgrand, "#######0.00"))

				myform.MSHFlexGrid1.row = v_Row
				myform.MSHFlexGrid1.col = 7
				myform.MSHFlexGrid1.cellfontbold = True
				myform.MSHFlexGrid1.set_TextMatrix(v_Row, 7, Format(trategross1, "#######0.00"))

				myform.MSHFlexGrid1.row = v_Row
				myform.MSHFlexGrid1.col = 8
				myform.MSHFlexGrid1.cellfontbold = True
				myform.MSHFlexGrid1.set_TextMatrix(v_Row, 8, Format(tinst1, "#######0.00"))

				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				v_Row = v_Row + 1
			End If

			'GRAND TOTAL
			ttot = ttot + pcnt
			grand_GROSS = grand_GROSS + mvocamt
			totgrand = totgrand + mvocamt1

			totaltrate = totaltrate + tgrand
			tottpqty = tottpqty + trategross1
			trateinst = trateinst + tinst1

			pcnt = 0
			mvocamt = 0
			mvocamt1 = 0

			tgrand = 0
			trategross1 = 0
			tinst1 = 0

			' The grand total is written after one blank row, on yellow cells, and only if at
			' least one detail row was written.
			If ttot > 0 Then
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				v_Row = v_Row + 1

				myform.MSHFlexGrid1.row = v_Row
				myform.MSHFlexGrid1.col = 2
				myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
				myform.MSHFlexGrid1.set_TextMatrix(v_Row, 2, "GRAND TOTAL : " & CStr(Val(ttot)))

				myform.MSHFlexGrid1.row = v_Row
				myform.MSHFlexGrid1.col = 3
				myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
				myform.MSHFlexGrid1.set_TextMatrix(v_Row, 3, Format(grand_GROSS, "#######0.00"))

				myform.MSHFlexGrid1.row = v_Row
				myform.MSHFlexGrid1.col = 4
				myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
				myform.MSHFlexGrid1.set_TextMatrix(v_Row, 4, Format(totgrand, "#######0.00"))

				myform.MSHFlexGrid1.row = v_Row
				myform.MSHFlexGrid1.col = 5
				myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
				myform.MSHFlexGrid1.set_TextMatrix(v_Row, 5, Format(totaltrate, "#######0.00"))

				myform.MSHFlexGrid1.row = v_Row
				myform.MSHFlexGrid1.col = 7
				myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
				myform.MSHFlexGrid1.set_TextMatrix(v_Row, 7, Format(tottpqty, "#######0.00"))

				myform.MSHFlexGrid1.row = v_Row
				myform.MSHFlexGrid1.col = 8
				myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
				myform.MSHFlexGrid1.set_TextMatrix(v_Row, 8, Format(trateinst, "#######0.00"))

				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				v_Row = v_Row + 1
			End If
		End If

		' The recordset is closed only while it is still open, since the early-exit path inside
		' the loop is the one that closes it there.
		If Not IsNothing(rsRep) Then
			If rsRep.State = 1 Then rsRep.Close()
			rsRep = Nothing
		End If

		' The log entry uses the form title and at most the first 200 characters of the label
		' text.
		Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

		pmsCloseProcess(pros)
		myform.show()

		DSJRec.Close()
		rsRep = Nothing
		' A garbage collection is forced once the connection and recordset have been released.
		System.GC.Collect()
	End Sub
End Class
