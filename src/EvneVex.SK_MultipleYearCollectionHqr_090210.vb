' Fills myform's grid with totals of credit amounts from Moneydetail, one row per party or per
' HQtr, area or salesman, across every year connection in M_Con. Headers are laid out first: one
' column per month found in the years when P_Rt2 is above zero, otherwise one column per year.
' Each connection is then queried in turn, and each amount is added into the cell whose header
' matches the record's Smonth. Two hidden columns carry the group name and a group-plus-label key,
' so after all years are read the grid can be sorted, rows with the same label merged, a grand
' total added, and group header, spacer and subtotal rows inserted by moving rows. The hidden
' columns are removed at the end and a user log entry is written.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex
	''' <summary>
	''' M_Con, M_ConCdt1 and M_ConCdt2 are parallel arrays in which index p pairs a connection with
	''' that year's start and end dates. P_Rt1, P_Rt44 and P_Rt55 choose HQtr, area or salesman
	''' grouping, tested in that order, and P_Rt3 above zero makes the group itself the row label.
	''' areanme, spnme and P_THQR are spliced into SQL IN clauses, so they must arrive as quoted
	''' comma lists such as 'X','Y'.
	''' </summary>
	Public Sub SK_MultipleYearCollectionHqr_090210(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal areanme As Object, ByVal spnme As Object, ByVal M_Con() As ADODB.Connection, ByVal M_ConCdt1() As Date, ByVal M_ConCdt2() As Date, ByVal P_Rt1 As Object, ByVal P_Rt2 As Object, ByVal P_Rt3 As Object, ByVal P_Rt44 As Object, ByVal P_Rt55 As Object, ByVal P_NarrationP1 As Object, ByVal P_NarrationP As Object, ByVal P_THQR As Object, ByVal loginoperator As String)
		' Errors do not stop the routine, so a failing grid or field call is skipped; only the
		' report query open below checks Err itself and stops.
		On Error Resume Next
		Dim PmsErrorLog As clsPmsErrorLog
		Dim pvconnx As ADODB.Connection
		Dim rst As ADODB.Recordset
		Dim strSQl, sPeriod As String
		Dim k As Integer
		Dim p As Object
		Dim l As Object
		Dim hlp, hlp1 As String
		Dim cdate1, cdate2, mydate1, mydate2 As Date
		Dim mth12, cmnth As Object
		Dim lrw, Lcl, Lrw1 As Integer
		Dim srname, arname, quote As String
		Dim value As Double
		Dim ps_Yr1 As String
		Dim mn1, mn2, mn3, mn4, yr1, yr2 As Object
		Dim dbtot As Double
		Dim pv30, pv31, pv32 As Object
		Dim x4, pv34 As Integer
		Dim frpd As String
		Dim pscrr1 As String
		Dim i1 As Integer
		Dim Tcount As Integer
		Dim sHqr As String
		Dim smhqr As String
		Dim PassDt1, PassDt2 As Date
		Dim totL As Object
		Dim sav As Integer
		Dim pintrecordcnt As Integer
		Dim PstrCnt, PstrCnt1 As Long
		Dim sReading As String
		Dim Ecol As Integer
		Dim areacheck, check9 As String
		Dim cnt7, cnt8, cnt9, cnt10, rday As Integer

		PmsErrorLog = New clsPmsErrorLog

		pvconnx = New ADODB.Connection
		pvconnx.Open(constring)

		rst = New ADODB.Recordset

		' k keeps its default of 0 at this point, so the form is shown and the progress dialog
		' further down also runs.
		If k = 0 Then
			myform.Show()
		Else
			myform.Hide()
		End If

		myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
		myform.Label3.text = P_NarrationP
		myform.text = P_NarrationP1


		' With P_Rt2 above zero the value columns are calendar months; otherwise each year
		' connection gets one column.
		If Val(P_Rt2) > 0 Then

			'Period condition ----------------
			cdate1 = DateSerial(Year(cdt1), Month(cdt1), 1)
			cdate2 = Format(cdt2, "dd/MM/yyyy")

			' For each month from the first of cdt1's month up to cdt2, every year connection is
			' scanned for the month with the same number inside its own range, giving one 'MMM yy'
			' label per year. E.g. Jan to Feb over years Apr 22-Mar 23 and Apr 23-Mar 24 gives
			' hlp1 Jan 23$Jan 24$Feb 23$Feb 24, and hlp holds the same labels quoted for the SQL
			' IN list.
			Do While cdate1 <= cdate2
				mth12 = Format(cdate1, "MM")
				sPeriod = ""
				For p = LBound(M_Con) To UBound(M_Con)
					mydate1 = M_ConCdt1(p)
					mydate2 = M_ConCdt2(p)
					' mydate1 steps one month at a time from the year's start, so the label found
					' carries that year's own calendar year.
					Do While mydate1 < mydate2
						cmnth = Format(mydate1, "MM")
						If Val(mth12) = Val(cmnth) Then
							sPeriod = Format(mydate1, "MMM yy")
							Exit Do
						End If
						mydate1 = DateAdd("m", 1, mydate1)
					Loop
					If sPeriod <> "" Then
						If hlp1 = "" Then
							hlp1 = sPeriod
						Else
							hlp1 = hlp1 & "$" & sPeriod
						End If
						If hlp = "" Then
							hlp = "'" & sPeriod & "'"
						Else
							hlp = hlp & ",'" & sPeriod & "'"
						End If
					End If
				Next p
				cdate1 = DateAdd("m", 1, cdate1)
			Loop

			' pv30 holds the labels month first and year second, and this order becomes the
			' left-to-right column order.
			pv30 = Split(hlp1, "$")

			myform.MSHFlexGrid1.Rows = 2
			myform.MSHFlexGrid1.set_Cols(1)


			If Val(P_Rt3) > 0 Then
				myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr NAME")
			Else
				myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME")
			End If
			myform.MSHFlexGrid1.set_ColWidth(0, 3000)
			myform.MSHFlexGrid1.set_ColAlignment(0, 1)
			myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
			value = 0
			' The loop can make several passes. On the last entry p is set to -1, so Next restarts
			' it at 0, and value moves to the next comma-separated part of each entry. The labels
			' hold no commas, so pv31 has one part, value 1 exceeds its bound 0, and the loop ends
			' after one pass with one column per label.
			For p = LBound(pv30) To UBound(pv30)
				pv31 = Split(pv30(p), ",")
				pv32 = pv31(value)
				Lcl = myform.MSHFlexGrid1.get_Cols()
				myform.MSHFlexGrid1.set_Cols(Lcl + 1)
				myform.MSHFlexGrid1.set_TextMatrix(0, Lcl, UCase(pv32))
				myform.MSHFlexGrid1.set_ColWidth(Lcl, 1800)
				myform.MSHFlexGrid1.set_ColAlignment(Lcl, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(Lcl, 7)
				If p = UBound(pv30) Then
					p = -1
					value = value + 1
				End If
				If value > UBound(pv31) Then Exit For

			Next p

			' A TOTAL column is added only when a row can have more than one value column, that
			' is, several years or several months.
			If UBound(M_Con) > 0 Or UBound(pv30) > 0 Then
				sav = 1
			Else
				sav = 0
			End If


			If Val(sav) > 0 Then

				Lcl = myform.MSHFlexGrid1.get_Cols()
				myform.MSHFlexGrid1.set_Cols(Lcl + 1)
				myform.MSHFlexGrid1.set_TextMatrix(0, Lcl, "TOTAL")
				myform.MSHFlexGrid1.set_ColWidth(Lcl, 1500)
				myform.MSHFlexGrid1.set_ColAlignment(Lcl, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(Lcl, 1)

			End If


			' Two width-1 columns are kept hidden. The first receives the group name and the
			' second the group-plus-label key used for sorting and merging. Later code finds them
			' as Cols-2 and Cols-1, and Cols-3 is the TOTAL column when one was added.
			Lcl = myform.MSHFlexGrid1.get_Cols()
			myform.MSHFlexGrid1.set_Cols(Lcl + 2)
			myform.MSHFlexGrid1.set_ColWidth(Lcl, 1)
			myform.MSHFlexGrid1.set_ColWidth(Lcl + 1, 1)


		Else
			myform.MSHFlexGrid1.Clear()
			myform.MSHFlexGrid1.Rows = 2
			myform.MSHFlexGrid1.set_Cols(1)
			If Val(P_Rt3) > 0 Then
				myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / AREA / SALESPERSON")
			Else
				myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME")
			End If
			myform.MSHFlexGrid1.set_ColWidth(0, 3300)
			myform.MSHFlexGrid1.set_ColAlignment(0, 1)

			' Each header is the year's range in upper case, e.g. APR 22-MAR 23, which must match
			' the Smonth text that the yearly query returns for that year.
			For p = LBound(M_Con) To UBound(M_Con)
				ps_Yr1 = Format(M_ConCdt1(p), "MMM yy") & "-" & Format(M_ConCdt2(p), "MMM yy")
				Lcl = myform.MSHFlexGrid1.get_Cols()
				myform.MSHFlexGrid1.set_Cols(Lcl + 1)
				myform.MSHFlexGrid1.set_TextMatrix(0, Lcl, UCase(ps_Yr1))
				myform.MSHFlexGrid1.set_ColWidth(Lcl, 2000)
				myform.MSHFlexGrid1.set_ColAlignment(Lcl, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(Lcl, 7)
				myform.MSHFlexGrid1.set_ColData(Lcl, p + 1)
			Next p

			If UBound(M_Con) > 0 Then
				sav = 1
			Else
				sav = 0
			End If


			If Val(sav) > 0 Then

				Lcl = myform.MSHFlexGrid1.get_Cols()
				myform.MSHFlexGrid1.set_Cols(Lcl + 1)
				myform.MSHFlexGrid1.set_TextMatrix(0, Lcl, "TOTAL")
				myform.MSHFlexGrid1.set_ColWidth(Lcl, 1500)
				myform.MSHFlexGrid1.set_ColAlignment(Lcl, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(Lcl, 7)

			End If

			Lcl = myform.MSHFlexGrid1.get_Cols()
			myform.MSHFlexGrid1.set_Cols(Lcl + 2)
			myform.MSHFlexGrid1.set_ColWidth(Lcl, 1)
			myform.MSHFlexGrid1.set_ColWidth(Lcl + 1, 1)

		End If

		' P_NarrationP is a ByVal copy, so this new text only feeds the progress dialog; the label
		' already shows the caller's text.
		If k = 0 Then
			P_NarrationP = "MultiYear Collection HQtr Party Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
			pintrecordcnt = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", P_NarrationP)
		End If

		' Each year connection is queried in turn. The connections are only read here and are not
		' closed by this routine.
		For p = LBound(M_Con) To UBound(M_Con)
			mn1 = Format(cdt1, "MM")
			mn2 = Format(cdt1, "dd")
			yr1 = Format(M_ConCdt1(p), "yyyy")
			mn3 = Format(cdt2, "MM")
			mn4 = Format(cdt2, "dd")
			yr2 = Format(M_ConCdt2(p), "yyyy")
			' The day and month of cdt1 and cdt2 are moved into this year's calendar years, and a
			' start that lands before the year begins moves on one year. With a year
			' 01/04/2022-31/03/2023, cdt1 of 15 Jan gives 15/01/2022, which becomes 15/01/2023,
			' and cdt2 of 28 Feb gives 28/02/2023.
			PassDt1 = DateSerial(yr1, mn1, mn2)
			If PassDt1 < M_ConCdt1(p) Then PassDt1 = DateAdd("yyyy", 1, PassDt1)
			' Month-first text suits the Access-style #date# literals in the queries below.
			p_Dt1 = Format(PassDt1, "MM/dd/yyyy")
			PassDt2 = DateSerial(yr2, mn3, mn4)
			p_Dt2 = Format(PassDt2, "MM/dd/yyyy")

			ps_Yr1 = Format(M_ConCdt1(p), "MMM yy") & "-" & Format(M_ConCdt2(p), "MMM yy")


			' In area mode, area and HQtr filters apply only when both lists are non-empty.
			' Salesman mode likewise needs both spnme and P_THQR, and otherwise only a non-empty
			' P_THQR filters by HQtr; an empty list drops that whole filter. Each case has a
			' monthly form, which matches Format(mdate,'MMM YY') against hlp, and a yearly form,
			' which uses the date range with the year label as Smonth.
			If Val(P_Rt44) = 1 Then

				If LTrim(RTrim(areanme)) <> "" And LTrim(RTrim(P_THQR)) <> "" Then

					If Val(P_Rt2) > 0 Then
						' Only Moneydetail lines with a positive credit amount and account type Cr
						' are summed. Grouping goes down to the date, so one party can return
						' several records per month, and these add into the same cell.
						strSQl = "Select area.areaname as aname,district.districtname As Hqr,SM.pname as Salesman,Party.Pname As Party,Moneydetail.mdate As Sdate," & _
						"Format(Moneydetail.mdate,'MMM YY') As Smonth, Sum(Moneydetail.cramount) As Coll From (((([Money] LEFT JOIN party as SM on Money.salespersonno=SM.pcode)" & _
						" LEFT JOIN Moneydetail on Money.mno=Moneydetail.mno) LEFT JOIN Party On moneydetail.Pcode = Party.Pcode)" & _
						" LEFT JOIN District On Party.Partydistrict = district.districtno) LEFT JOIN area on district.areano=area.areano " & _
						" Where district.districtname In (" & P_THQR & ") and area.areaname In (" & areanme & ") And Format(Moneydetail.mdate,'MMM YY') In (" & hlp & ") " & _
						"And moneydetail.cramount > (0) and moneydetail.acctype='Cr' " & _
						"Group By area.areaname,district.districtname,SM.pname,Party.Pname,moneydetail.mdate"
					Else
						strSQl = "Select area.areaname as aname,district.districtname As Hqr,SM.pname as Salesman,Party.Pname As Party,Moneydetail.mdate As Sdate," & _
						"'" & ps_Yr1 & "' As Smonth, Sum(Moneydetail.cramount) As Coll From (((([Money] LEFT JOIN party as SM on Money.salespersonno=SM.pcode)" & _
						" LEFT JOIN Moneydetail on Money.mno=Moneydetail.mno) LEFT JOIN Party On moneydetail.Pcode = Party.Pcode)" & _
						" LEFT JOIN District On Party.Partydistrict = district.districtno) LEFT JOIN area on district.areano=area.areano " & _
						"Where district.districtname In (" & P_THQR & ") and area.areaname In (" & areanme & ") And Moneydetail.mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And moneydetail.cramount > (0) and moneydetail.acctype='Cr' " & _
						"Group By area.areaname,district.districtname,SM.pname,Party.Pname,Moneydetail.mdate"
					End If
				Else
					If Val(P_Rt2) > 0 Then
						strSQl = "Select area.areaname as aname,district.districtname As Hqr,SM.pname as Salesman,Party.Pname As Party,Moneydetail.mdate As Sdate," & _
						"Format(Moneydetail.mdate,'MMM YY') As Smonth, Sum(Moneydetail.cramount) As Coll From (((([Money] LEFT JOIN party as SM on Money.salespersonno=SM.pcode)" & _
						" LEFT JOIN Moneydetail on Money.mno=Moneydetail.mno) LEFT JOIN Party On moneydetail.Pcode = Party.Pcode)" & _
						" LEFT JOIN District On Party.Partydistrict = district.districtno) LEFT JOIN area on district.areano=area.areano " & _
						"Where Format(Moneydetail.mdate,'MMM YY') In (" & hlp & ") " & _
						"And moneydetail.cramount > (0) and moneydetail.acctype='Cr' " & _
						"Group By area.areaname,district.districtname,SM.pname,Party.Pname,moneydetail.mdate"
					Else
						strSQl = "Select area.areaname as aname,district.districtname As Hqr,SM.pname as Salesman,Party.Pname As Party,Moneydetail.mdate As Sdate," & _
						"'" & ps_Yr1 & "' As Smonth, Sum(Moneydetail.cramount) As Coll From (((([Money] LEFT JOIN party as SM on Money.salespersonno=SM.pcode)" & _
						" LEFT JOIN Moneydetail on Money.mno=Moneydetail.mno) LEFT JOIN Party On moneydetail.Pcode = Party.Pcode)" & _
						" LEFT JOIN District On Party.Partydistrict = district.districtno) LEFT JOIN area on district.areano=area.areano " & _
						"Where Moneydetail.mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And moneydetail.cramount > (0) and moneydetail.acctype='Cr' " & _
						"Group By area.areaname,district.districtname,SM.pname,Party.Pname,Moneydetail.mdate"
					End If

				End If


			Else
				If Val(P_Rt55) = 1 Then
					If LTrim(RTrim(spnme)) <> "" And LTrim(RTrim(P_THQR)) <> "" Then
						If Val(P_Rt2) > 0 Then
							strSQl = "Select area.areaname as aname,district.districtname As Hqr,SM.pname as Salesman,Party.Pname As Party,Moneydetail.mdate As Sdate," & _
							"Format(Moneydetail.mdate,'MMM YY') As Smonth, Sum(Moneydetail.cramount) As Coll From (((([Money] LEFT JOIN party as SM on Money.salespersonno=SM.pcode)" & _
							" LEFT JOIN Moneydetail on Money.mno=Moneydetail.mno) LEFT JOIN Party On moneydetail.Pcode = Party.Pcode)" & _
							" LEFT JOIN District On Party.Partydistrict = district.districtno) LEFT JOIN area on district.areano=area.areano " & _
							" Where district.districtname In (" & P_THQR & ") and SM.pname In (" & spnme & ") " & _
							" And Format(Moneydetail.mdate,'MMM YY') In (" & hlp & ") " & _
							"And moneydetail.cramount > (0) and moneydetail.acctype='Cr' " & _
							"Group By area.areaname,district.districtname,SM.pname,Party.Pname,moneydetail.mdate"
						Else
							strSQl = "Select area.areaname as aname,district.districtname As Hqr,SM.pname as Salesman,Party.Pname As Party,Moneydetail.mdate As Sdate," & _
							"'" & ps_Yr1 & "' As Smonth, Sum(Moneydetail.cramount) As Coll From (((([Money] LEFT JOIN party as SM on Money.salespersonno=SM.pcode)" & _
							" LEFT JOIN Moneydetail on Money.mno=Moneydetail.mno) LEFT JOIN Party On moneydetail.Pcode = Party.Pcode)" & _
							" LEFT JOIN District On Party.Partydistrict = district.districtno) LEFT JOIN area on district.areano=area.areano " & _
							"Where district.districtname In (" & P_THQR & ") and SM.pname In (" & spnme & ") " & _
							" And Moneydetail.mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And moneydetail.cramount > (0) and moneydetail.acctype='Cr' " & _
							"Group By area.areaname,district.districtname,SM.pname,Party.Pname,Moneydetail.mdate"
						End If
					Else
						If Val(P_Rt2) > 0 Then
							strSQl = "Select area.areaname as aname,district.districtname As Hqr,SM.pname as Salesman,Party.Pname As Party,Moneydetail.mdate As Sdate," & _
							"Format(Moneydetail.mdate,'MMM YY') As Smonth, Sum(Moneydetail.cramount) As Coll From (((([Money] LEFT JOIN party as SM on Money.salespersonno=SM.pcode)" & _
							" LEFT JOIN Moneydetail on Money.mno=Moneydetail.mno) LEFT JOIN Party On moneydetail.Pcode = Party.Pcode)" & _
							" LEFT JOIN District On Party.Partydistrict = district.districtno) LEFT JOIN area on district.areano=area.areano " & _
							"Where Format(Moneydetail.mdate,'MMM YY') In (" & hlp & ") " & _
							"And moneydetail.cramount > (0) and moneydetail.acctype='Cr' " & _
							"Group By area.areaname,district.districtname,SM.pname,Party.Pname,moneydetail.mdate"
						Else
							strSQl = "Select area.areaname as aname,district.districtname As Hqr,SM.pname as Salesman,Party.Pname As Party,Moneydetail.mdate As Sdate," & _
							"'" & ps_Yr1 & "' As Smonth, Sum(Moneydetail.cramount) As Coll From (((([Money] LEFT JOIN party as SM on Money.salespersonno=SM.pcode)" & _
							" LEFT JOIN Moneydetail on Money.mno=Moneydetail.mno) LEFT JOIN Party On moneydetail.Pcode = Party.Pcode)" & _
							" LEFT JOIN District On Party.Partydistrict = district.districtno) LEFT JOIN area on district.areano=area.areano " & _
							"Where Moneydetail.mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And moneydetail.cramount > (0) and moneydetail.acctype='Cr' " & _
							"Group By area.areaname,district.districtname,SM.pname,Party.Pname,Moneydetail.mdate"
						End If
					End If
				Else

					If LTrim(RTrim(P_THQR)) <> "" Then
						If Val(P_Rt2) > 0 Then
							strSQl = "Select area.areaname as aname,district.districtname As Hqr,SM.pname as Salesman,Party.Pname As Party,Moneydetail.mdate As Sdate," & _
							"Format(Moneydetail.mdate,'MMM YY') As Smonth, Sum(Moneydetail.cramount) As Coll From (((([Money] LEFT JOIN party as SM on Money.salespersonno=SM.pcode)" & _
							" LEFT JOIN Moneydetail on Money.mno=Moneydetail.mno) LEFT JOIN Party On moneydetail.Pcode = Party.Pcode)" & _
							" LEFT JOIN District On Party.Partydistrict = district.districtno) LEFT JOIN area on district.areano=area.areano " & _
							" Where district.districtname In (" & P_THQR & ") And Format(Moneydetail.mdate,'MMM YY') In (" & hlp & ") " & _
							"And moneydetail.cramount > (0) and moneydetail.acctype='Cr' " & _
							"Group By area.areaname,district.districtname,SM.pname,Party.Pname,moneydetail.mdate"
						Else
							strSQl = "Select area.areaname as aname,district.districtname As Hqr,SM.pname as Salesman,Party.Pname As Party,Moneydetail.mdate As Sdate," & _
							"'" & ps_Yr1 & "' As Smonth, Sum(Moneydetail.cramount) As Coll From (((([Money] LEFT JOIN party as SM on Money.salespersonno=SM.pcode)" & _
							" LEFT JOIN Moneydetail on Money.mno=Moneydetail.mno) LEFT JOIN Party On moneydetail.Pcode = Party.Pcode)" & _
							" LEFT JOIN District On Party.Partydistrict = district.districtno) LEFT JOIN area on district.areano=area.areano " & _
							"Where district.districtname In (" & P_THQR & ") And Moneydetail.mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And moneydetail.cramount > (0) and moneydetail.acctype='Cr' " & _
							"Group By area.areaname,district.districtname,SM.pname,Party.Pname,Moneydetail.mdate"
						End If
					Else
						If Val(P_Rt2) > 0 Then
							strSQl = "Select area.areaname as aname,district.districtname As Hqr,SM.pname as Salesman,Party.Pname As Party,Moneydetail.mdate As Sdate," & _
							"Format(Moneydetail.mdate,'MMM YY') As Smonth, Sum(Moneydetail.cramount) As Coll From (((([Money] LEFT JOIN party as SM on Money.salespersonno=SM.pcode)" & _
							" LEFT JOIN Moneydetail on Money.mno=Moneydetail.mno) LEFT JOIN Party On moneydetail.Pcode = Party.Pcode)" & _
							" LEFT JOIN District On Party.Partydistrict = district.districtno) LEFT JOIN area on district.areano=area.areano " & _
							"Where Format(Moneydetail.mdate,'MMM YY') In (" & hlp & ") " & _
							"And moneydetail.cramount > (0) and moneydetail.acctype='Cr' " & _
							"Group By area.areaname,district.districtname,SM.pname,Party.Pname,moneydetail.mdate"
						Else
							strSQl = "Select area.areaname as aname,district.districtname As Hqr,SM.pname as Salesman,Party.Pname As Party,Moneydetail.mdate As Sdate," & _
							"'" & ps_Yr1 & "' As Smonth, Sum(Moneydetail.cramount) As Coll From (((([Money] LEFT JOIN party as SM on Money.salespersonno=SM.pcode)" & _
							" LEFT JOIN Moneydetail on Money.mno=Moneydetail.mno) LEFT JOIN Party On moneydetail.Pcode = Party.Pcode)" & _
							" LEFT JOIN District On Party.Partydistrict = district.districtno) LEFT JOIN area on district.areano=area.areano " & _
							"Where Moneydetail.mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And moneydetail.cramount > (0) and moneydetail.acctype='Cr' " & _
							"Group By area.areaname,district.districtname,SM.pname,Party.Pname,Moneydetail.mdate"
						End If
					End If
				End If
			End If


			rst = Nothing
			rst = New ADODB.Recordset

			' Err is cleared so that the test after the open reflects only this query. A failure
			' shows the message, closes the progress dialog and ends the report with the grid as
			' far as it was built.
			Err.Clear()
			' The first flag found decides the ORDER BY. Records with the same group and label
			' must be adjacent, because a new grid row starts only when the key differs from the
			' previous record's.
			If Val(P_Rt1) > 0 Or Val(P_Rt3) > 0 Then
				rst.Open(strSQl & " Order By district.districtname,area.areaname,Party.Pname,SM.pname", M_Con(p), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
			Else
				If Val(P_Rt44) > 0 Or Val(P_Rt3) > 0 Then
					rst.Open(strSQl & " Order By area.areaname,district.districtname,Party.Pname,SM.pname", M_Con(p), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
				Else
					If Val(P_Rt55) > 0 Or Val(P_Rt3) > 0 Then
						rst.Open(strSQl & " Order By SM.pname,area.areaname,district.districtname,Party.Pname", M_Con(p), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
					Else
						rst.Open(strSQl & " Order By Party.Pname", M_Con(p), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
					End If
				End If
			End If
			If Err.Number <> 0 Then
				MsgBox(Err.Description)
				Call pmsCloseProcess(pintrecordcnt)
				If pvconnx.State = 1 Then pvconnx.Close()
				Exit Sub
			End If

			' RecordCount gives a real count here because the recordset is opened with a static
			' cursor.
			Tcount = rst.RecordCount

			PstrCnt = Tcount + 1
			PstrCnt1 = 1

			sReading = "Reading F.Year : " & Format(M_ConCdt1(p), "dd/MM/yy") & " - " & Format(M_ConCdt2(p), "dd/MM/yy")

			If Tcount > 0 Then
				Do While Not rst.EOF
					' sHqr is the group name for the hidden column, or empty when P_Rt3 is set or
					' no group flag is on. A null group becomes a BLANK placeholder so that it
					' still forms its own group.
					If Val(P_Rt1) > 0 And Val(P_Rt3) = 0 Then

						If Not IsDBNull(rst.Fields("Hqr").Value) Then
							sHqr = rst.Fields("Hqr").Value
						Else
							sHqr = "BLANK HQtr"
						End If

					Else

						If Val(P_Rt44) > 0 And Val(P_Rt3) = 0 Then
							If Not IsDBNull(rst.Fields("aname").Value) Then
								sHqr = rst.Fields("aname").Value
							Else
								sHqr = "BLANK AREA"
							End If
						Else
							If Val(P_Rt55) > 0 And Val(P_Rt3) = 0 Then
								If Not IsDBNull(rst.Fields("Salesman").Value) Then
									sHqr = rst.Fields("Salesman").Value
								Else
									sHqr = "BLANK SALESMAN"
								End If
							Else
								sHqr = ""
							End If
						End If
					End If

					' smhqr is the visible row label: the group itself when P_Rt3 is set,
					' otherwise the party name.
					If Val(P_Rt3) > 0 Then
						If Val(P_Rt1) > 0 Then
							If Not IsDBNull(rst.Fields("Hqr").Value) Then
								smhqr = rst.Fields("Hqr").Value
							Else
								smhqr = "BLANK HQtr"
							End If
						Else
							If Val(P_Rt44) > 0 Then
								If Not IsDBNull(rst.Fields("aname").Value) Then
									smhqr = rst.Fields("aname").Value
								Else
									smhqr = "BLANK AREA"
								End If
							Else
								If Val(P_Rt55) > 0 Then
									If Not IsDBNull(rst.Fields("Salesman").Value) Then
										smhqr = rst.Fields("Salesman").Value
									Else
										smhqr = "BLANK SALESMAN"
									End If

								End If
							End If
						End If
					Else
						If Not IsDBNull(rst.Fields("Party").Value) Then
							smhqr = rst.Fields("Party").Value
						Else
							smhqr = ""
						End If
					End If


					srname = sHqr & smhqr

					' quote keeps the previous record's key across records and across years, so a
					' new row of 0.00 cells is added only when the key changes. A key repeated by
					' a later year gets its own row, which is merged after sorting.
					If srname <> quote Then

						lrw = myform.MSHFlexGrid1.Rows
						myform.MSHFlexGrid1.Rows = lrw + 1
						myform.MSHFlexGrid1.set_TextMatrix(lrw, 0, smhqr)
						For l = 1 To myform.MSHFlexGrid1.get_Cols() - 1
							myform.MSHFlexGrid1.set_TextMatrix(lrw, l, "0.00")
						Next l
					End If
					quote = srname

					arname = rst.Fields("Smonth").Value
					If Not IsDBNull(rst.Fields("Coll").Value) Then
						dbtot = Format(rst.Fields("Coll").Value, "########0.00")
					Else
						dbtot = 0
					End If

					' The amount goes to the column whose header equals Smonth, ignoring case,
					' e.g. Smonth Jan 23 lands in the JAN 23 column.
					For l = 1 To myform.MSHFlexGrid1.get_Cols() - 1
						If UCase(arname) = UCase(myform.MSHFlexGrid1.get_TextMatrix(0, l)) Then
							i1 = l
							Exit For
						End If
					Next l
					myform.MSHFlexGrid1.set_TextMatrix(lrw, i1, Val(myform.MSHFlexGrid1.get_TextMatrix(lrw, i1)) + Val(dbtot))

					myform.MSHFlexGrid1.set_TextMatrix(lrw, i1, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(lrw, i1)), "########0.00"))


					' When a TOTAL column exists, the amount is also added there. The hidden group
					' and key columns are rewritten on every record.
					Ecol = myform.MSHFlexGrid1.get_Cols() - 3
					If Val(sav) > 0 Then

						myform.MSHFlexGrid1.set_TextMatrix(lrw, Ecol, Val(myform.MSHFlexGrid1.get_TextMatrix(lrw, Ecol)) + Val(dbtot))
						myform.MSHFlexGrid1.set_TextMatrix(lrw, Ecol, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(lrw, Ecol)), "########0.00"))

					End If

					myform.MSHFlexGrid1.set_TextMatrix(lrw, Ecol + 1, sHqr)
					myform.MSHFlexGrid1.set_TextMatrix(lrw, Ecol + 2, sHqr & smhqr)

					rst.MoveNext()
				Loop
			End If

			If Not IsNothing(rst) Then
				If rst.State = 1 Then
					rst.Close()
				End If
				rst = Nothing
			End If


		Next p


		' Sort 1 is a generic ascending sort on the current column, here the hidden key. Rows of
		' one group therefore sit together, with equal labels adjacent inside it.
		myform.MSHFlexGrid1.FixedRows = 1

		myform.MSHFlexGrid1.Col = myform.MSHFlexGrid1.get_Cols() - 1
		myform.MSHFlexGrid1.Sort = 1
		x4 = myform.MSHFlexGrid1.Rows - 1
		pv34 = myform.MSHFlexGrid1.get_Cols() - 1


		' totL has one slot per column and first collects the grand total of every data row.
		totL = New Object(pv34) {}
		' Rows are walked from the bottom up to row 2, so removing a merged row leaves the
		' unvisited rows above it in place. Row 1 is the blank row made with the headers.
		For p = x4 To 2 Step -1

			For i1 = 1 To myform.MSHFlexGrid1.get_Cols() - 1
				totL(i1) = Val(totL(i1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(p, i1))
			Next i1

			frpd = myform.MSHFlexGrid1.get_TextMatrix(p, 0)

			Ecol = myform.MSHFlexGrid1.get_Cols() - 2

			pscrr1 = myform.MSHFlexGrid1.get_TextMatrix(p, Ecol)

			' When the group column changes, cnt10 counts the rows to insert later for group
			' headers, blank spacers and subtotals. check9 is cleared so that the same party in
			' two groups is not merged.
			If pscrr1 <> areacheck Then
				If cnt9 > 1 Then
					cnt10 = cnt10 + 1
				End If
				If cnt9 > 0 Then
					cnt10 = cnt10 + 1
				End If
				cnt10 = cnt10 + 1
				check9 = ""
			End If

			' A new label makes this row the merge target rday. A row with the same label as the
			' one below is added into rday, moved to the bottom and dropped, and rday then moves
			' up one because the target shifted. E.g. with label ABC at rows 5 and 6, row 6
			' becomes rday, row 5 is added into it and removed, and the merged row is now row 5.
			If frpd <> check9 Then
				rday = p
				cnt7 = 0
				cnt8 = cnt8 + 1
				cnt9 = cnt9 + 1
			End If

			check9 = myform.MSHFlexGrid1.get_TextMatrix(p, 0)

			Ecol = myform.MSHFlexGrid1.get_Cols() - 2
			areacheck = myform.MSHFlexGrid1.get_TextMatrix(p, Ecol)

			If cnt7 > 0 Then
				For i1 = 1 To myform.MSHFlexGrid1.get_Cols() - 3
					myform.MSHFlexGrid1.set_TextMatrix(rday, i1, Val(myform.MSHFlexGrid1.get_TextMatrix(rday, i1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(p, i1)))
					myform.MSHFlexGrid1.set_TextMatrix(rday, i1, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(rday, i1)), "########0.00"))
				Next i1
				myform.MSHFlexGrid1.set_RowPosition(p, myform.MSHFlexGrid1.Rows - 1)
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows - 1
				rday = rday - 1
			End If
			' cnt7 only marks that the next row up is not the first of its run.
			cnt7 = 5

		Next p

		' A grand total appears only when there is more than one distinct label. It takes the form
		' of a blank spacer row followed by a yellow TOTAL row holding totL for the value columns.
		If cnt8 > 1 Then
			lrw = myform.MSHFlexGrid1.Rows
			myform.MSHFlexGrid1.Rows = lrw + 1
			lrw = myform.MSHFlexGrid1.Rows
			myform.MSHFlexGrid1.Rows = lrw + 1
			myform.MSHFlexGrid1.row = lrw
			myform.MSHFlexGrid1.col = 0
			myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
			myform.MSHFlexGrid1.set_TextMatrix(lrw, 0, "TOTAL : ")
			For i1 = 1 To myform.MSHFlexGrid1.get_Cols() - 3
				myform.MSHFlexGrid1.row = lrw
				myform.MSHFlexGrid1.col = i1
				myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
				myform.MSHFlexGrid1.set_TextMatrix(lrw, i1, Format(Val(totL(i1)), "########0.00"))
			Next i1
		End If

		If cnt9 > 1 Then
			cnt10 = cnt10 + 1
		End If

		' The For bound below is fixed on entry, so the grid is first grown by cnt10 rows.
		' Inserted rows push data rows down, and the extra length lets p still reach them. The
		' added rows stay blank and are skipped, since their group column is empty.
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + cnt10
		Lrw1 = myform.MSHFlexGrid1.Rows - 1

		pscrr1 = ""
		areacheck = ""
		cnt8 = 0
		cnt10 = 0


		' Only rows with a group name in the hidden column count here. The blank row, the TOTAL
		' row and, in party mode with no group, every row are therefore skipped.
		For p = 2 To Lrw1 - 1

			Ecol = myform.MSHFlexGrid1.get_Cols() - 2

			If LTrim(RTrim(myform.MSHFlexGrid1.get_TextMatrix(p, Ecol))) <> "" Then

				pscrr1 = myform.MSHFlexGrid1.get_TextMatrix(p, Ecol)
				rday = p

				' On a new group, the previous group's subtotal is appended and moved to the
				' current position if that group had more than one row. Next comes a blank spacer
				' if a group came before, then the yellow group header. Each insert moves the
				' current data row down one, and rday tracks it.
				If pscrr1 <> areacheck Then
					If cnt8 > 1 Then

						If Val(P_Rt1) > 0 Then
							lrw = myform.MSHFlexGrid1.Rows
							myform.MSHFlexGrid1.Rows = lrw + 1
							myform.MSHFlexGrid1.row = lrw
							myform.MSHFlexGrid1.col = 0
							myform.MSHFlexGrid1.cellfontbold = True
							myform.MSHFlexGrid1.set_TextMatrix(lrw, 0, "HQtr TOTAL")

						Else
							If Val(P_Rt44) > 0 Then
								lrw = myform.MSHFlexGrid1.Rows
								myform.MSHFlexGrid1.Rows = lrw + 1
								myform.MSHFlexGrid1.row = lrw
								myform.MSHFlexGrid1.col = 0
								myform.MSHFlexGrid1.cellfontbold = True
								myform.MSHFlexGrid1.set_TextMatrix(lrw, 0, "AREA TOTAL")

							Else
								If Val(P_Rt55) > 0 Then
									lrw = myform.MSHFlexGrid1.Rows
									myform.MSHFlexGrid1.Rows = lrw + 1
									myform.MSHFlexGrid1.row = lrw
									myform.MSHFlexGrid1.col = 0
									myform.MSHFlexGrid1.cellfontbold = True
									myform.MSHFlexGrid1.set_TextMatrix(lrw, 0, "SALESMAN TOTAL")

								End If
							End If
						End If

						For i1 = 1 To myform.MSHFlexGrid1.get_Cols() - 3
							myform.MSHFlexGrid1.set_TextMatrix(lrw, i1, Format(Val(totL(i1)), "########0.00"))
						Next i1


						' RowPosition moves the appended bottom row to rday and shifts the rows
						' from rday down by one.
						myform.MSHFlexGrid1.set_RowPosition(lrw, rday)
						rday = rday + 1


					End If

					If cnt8 > 0 Then
						lrw = myform.MSHFlexGrid1.Rows
						myform.MSHFlexGrid1.Rows = lrw + 1

						myform.MSHFlexGrid1.set_RowPosition(lrw, rday)
						rday = rday + 1

					End If
					lrw = myform.MSHFlexGrid1.Rows
					myform.MSHFlexGrid1.Rows = lrw + 1
					myform.MSHFlexGrid1.set_TextMatrix(lrw, 0, pscrr1)

					myform.MSHFlexGrid1.Row = lrw
					myform.MSHFlexGrid1.Col = 0
					myform.MSHFlexGrid1.CellBackColor = Color.Yellow

					myform.MSHFlexGrid1.set_RowPosition(lrw, rday)
					rday = rday + 1

					cnt8 = 0
					cnt10 = cnt10 + 1

					For i1 = 1 To myform.MSHFlexGrid1.get_Cols() - 1
						totL(i1) = 0
					Next i1

				End If

				' The subtotal gathers the value and TOTAL columns of each data row in the group.
				' p is set to rday so that the loop continues after the row just counted, past the
				' inserted rows.
				Ecol = myform.MSHFlexGrid1.get_Cols() - 2
				areacheck = myform.MSHFlexGrid1.get_TextMatrix(rday, Ecol)

				For i1 = 1 To myform.MSHFlexGrid1.get_Cols() - 3
					totL(i1) = Val(totL(i1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rday, i1))
				Next i1

				cnt8 = cnt8 + 1
				p = rday

			End If

		Next p

		' The last group gets its subtotal here, because the loop only writes one when the next
		' group starts. It needs more than one row in that group, a group flag, and more than one
		' group.
		If cnt8 > 1 And (Val(P_Rt1) > 0 Or Val(P_Rt44) > 0 Or Val(P_Rt55) > 0) And Val(cnt10) > 1 Then

			rday = myform.MSHFlexGrid1.Rows - 2


			If Val(P_Rt1) > 0 Then

				lrw = myform.MSHFlexGrid1.Rows
				myform.MSHFlexGrid1.Rows = lrw + 1
				myform.MSHFlexGrid1.row = lrw
				myform.MSHFlexGrid1.col = 0
				myform.MSHFlexGrid1.cellfontbold = True
				myform.MSHFlexGrid1.set_TextMatrix(lrw, 0, "HQtr TOTAL")

			Else
				If Val(P_Rt44) > 0 Then

					lrw = myform.MSHFlexGrid1.Rows
					myform.MSHFlexGrid1.Rows = lrw + 1
					myform.MSHFlexGrid1.row = lrw
					myform.MSHFlexGrid1.col = 0
					myform.MSHFlexGrid1.cellfontbold = True
					myform.MSHFlexGrid1.set_TextMatrix(lrw, 0, "AREA TOTAL")
				Else
					If Val(P_Rt55) > 0 Then

						lrw = myform.MSHFlexGrid1.Rows
						myform.MSHFlexGrid1.Rows = lrw + 1
						myform.MSHFlexGrid1.row = lrw
						myform.MSHFlexGrid1.col = 0
						myform.MSHFlexGrid1.cellfontbold = True
						myform.MSHFlexGrid1.set_TextMatrix(lrw, 0, "SALESMAN TOTAL")

					End If
				End If
			End If

			For i1 = 1 To myform.MSHFlexGrid1.get_Cols() - 3
				myform.MSHFlexGrid1.set_TextMatrix(lrw, i1, Format(Val(totL(i1)), "########0.00"))
			Next i1
			myform.MSHFlexGrid1.set_RowPosition(lrw, rday)
			rday = rday + 1
		End If


		myform.MSHFlexGrid1.FixedRows = 1
		' Dropping two columns removes the hidden group and key columns now that grouping is done.
		myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() - 2)
		myform.MSHFlexGrid1.Row = 1
		myform.MSHFlexGrid1.Col = 1
		myform.mshflexgrid1.fixedrows = 1

		' The title and at most the first 200 characters of the label are written to the user log.
		Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, loginoperator)

		Call pmsCloseProcess(pintrecordcnt)

		myform = Nothing
		If pvconnx.State = 1 Then
			pvconnx.Close()
		End If
		rst = Nothing
		GC.Collect()

	End Sub
End Class
