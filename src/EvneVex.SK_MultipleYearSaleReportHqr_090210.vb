' Builds a comparison grid on myform.MSHFlexGrid1 by running one sales or transfer-out query per
' year database in M_Con and adding each year's quantity and amount into a pair of columns per
' year or, when P_Rt2 > 0, per month of each year. Each record lands in a row keyed by product, or
' by headquarters, group or salesperson name when P_Rt3 > 0. Two narrow trailing columns carry the
' grouping value and a sort key while the grid is built. After all years are read, the grid is
' sorted on that key, rows of the same name from different years are merged, and grand totals are
' added. Heading, blank and subtotal rows are then inserted per group, the two trailing columns
' are dropped, the captions are set and a user log entry is written.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex
	
	''' <summary>
	''' M_Con, M_ConCdt1 and M_ConCdt2 are read with the same index as one year's connection, start
	''' date and end date. groupnme, spnme and P_THQR are pasted straight into SQL In (...) lists,
	''' so they must already be quoted lists such as 'A','B'. p_Dt1 and p_Dt2 are overwritten for
	''' each year before use. P_Rt1, P_Rt44 and P_Rt55 pick headquarters, group or salesperson
	''' grouping, checked in that order.
	''' </summary>
	Public Sub SK_MultipleYearSaleReportHqr_090210(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal groupnme As Object, ByVal spnme As Object, ByVal M_Con() As ADODB.Connection, ByVal M_ConCdt1() As Date, ByVal M_ConCdt2() As Date, ByVal P_THQR As Object, ByVal P_RTYPE As Object, ByVal P_Rt1 As Object, ByVal P_Rt2 As Object, ByVal P_Rt3 As Object, ByVal P_Rt44 As Object, ByVal P_Rt55 As Object, ByVal P_Rt11 As Object, ByVal P_Rt33 As Object, ByVal P_NarrationP1 As Object, ByVal P_NarrationP As Object, ByVal loginoperator As String)
		' With errors skipped one statement at a time, a year whose query fails does not stop the
		' remaining years or the final layout steps.
		On Error Resume Next
		Dim i As Object
		Dim s As Object
		Dim j As Object
		Dim Search As Object
		Dim M_Qtr As Object
		Dim M_Col As Object
		Dim M_HQR1 As Object
		Dim sqlstr As String
		Dim Prevgrp As Object
		Dim Curgrp As Object
		Dim M_HQR As Object
		Dim M_LastRow As Object
		Dim M_Row As Object
		Dim M_Qty As Object
		Dim M_Amt As Object
		Dim M_LastCol As Object
		Dim FCol As Object
		Dim M_Row1 As Object
		Dim M_Mnth As Object
		Dim M_MNAM As Object
		Dim M_Col1 As Object
		Dim M_ChkTotal As Object
		Dim M_ErrLog As New clsPmsErrorLog
		Dim mdbtransaction As New ADODB.Connection
		mdbtransaction.Open((constring))
		Dim frstxn As New ADODB.Recordset
		' s is never assigned before this test, so under late binding the unset Object compares
		' equal to 0 and the form is shown.
		If s = 0 Then
			myform.Show()
		Else
			myform.Hide()
		End If

		' Monthly mode builds one quantity and amount column pair per month label of each year.
		' The other branch builds one pair per year.
		If Val(P_Rt2) > 0 Then
			Dim M_Bdt1 As Date
			M_Bdt1 = Format(cdt1, "dd/MM/yyyy")
			Dim M_Bdt2 As Date
			M_Bdt2 = Format(cdt2, "dd/MM/yyyy")
			Dim M_Mn As Object
			' Walks the report range one month at a time. For each month and each year it looks
			' for the first month in that year's range with the same month number.
			Do While M_Bdt1 <= M_Bdt2
				M_Mn = Format(M_Bdt1, "MM")
				M_Mnth = ""

				' The loop stops at UBound - 1, so the highest slot of M_Con is never read here or
				' in the query loop below.
				For j = LBound(M_Con) To UBound(M_Con) - 1
					M_Mnth = ""
					Dim dt1 As Date
					dt1 = M_ConCdt1(j)
					Dim dt2 As Date
					dt2 = M_ConCdt2(j)
					' Compares month numbers only. The first date in the year's range with that
					' month gives its "MMM yy" label, so the label carries that year's own
					' calendar year.
					Do While dt1 < dt2
						Dim M_ConMn As Object
						M_ConMn = Format(dt1, "MM")
						If Val(M_Mn) = Val(M_ConMn) Then
							M_Mnth = Format(dt1, "MMM yy")
							Exit Do
						End If
						dt1 = DateAdd("m", 1, dt1)
					Loop 
					' With slot 0 running 1 Apr 2023 to 31 Mar 2024, slot 1 running 1 Apr 2022 to
					' 31 Mar 2023, and a report range from April to May, Search becomes "Apr
					' 23$Apr 22$May 23$May 22". sqlstr becomes the quoted list 'Apr 23','Apr
					' 22','May 23','May 22', which the monthly queries use as their In filter.
					If M_Mnth <> "" Then
						If Search = "" Then
							Search = M_Mnth
						Else
							Search = Search & "$" & M_Mnth
						End If
						If sqlstr = "" Then
							sqlstr = "'" & M_Mnth & "'"
						Else
							sqlstr = sqlstr & ",'" & M_Mnth & "'"
						End If
					End If
				Next 
				M_Bdt1 = DateAdd("m", 1, M_Bdt1)
			Loop 
			Dim M_Monthly As Object
			M_Monthly = Split(Search, "$")
			' Row 0 is the header row and row 1 stays empty. Data rows are appended from row 2,
			' which is where the later passes start.
			myform.MSHFlexGrid1.Rows = 2
			myform.MSHFlexGrid1.set_Cols(1)
			If Val(P_Rt3) > 0 Then
				myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HEAD QTR. NAME")
			Else
				myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
			End If
			myform.MSHFlexGrid1.set_ColWidth(0, 3000)
			myform.MSHFlexGrid1.set_ColAlignment(0, 1)
			myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
			M_LastRow = 0

			' Each label is split on commas and its M_LastRow-th piece is used. Month labels hold
			' no comma, so M_Xp has one piece, and after the last label M_LastRow becomes 1 and
			' the Exit For below ends the pass.
			For i = LBound(M_Monthly) To UBound(M_Monthly)
				Dim M_Xp As Object
				M_Xp = Split(M_Monthly(i), ",")
				Dim xy As Object
				xy = M_Xp(M_LastRow)
				M_LastCol = myform.MSHFlexGrid1.get_Cols()
				' Each label adds two columns: the quantity column headed by the upper-cased
				' label, and "AMT" for the amount. Alignment 7 right-aligns the numbers.
				myform.MSHFlexGrid1.set_Cols(M_LastCol + 2)
				myform.MSHFlexGrid1.set_TextMatrix(0, M_LastCol, UCase(xy))
				myform.MSHFlexGrid1.set_ColWidth(M_LastCol, 1800)
				myform.MSHFlexGrid1.set_ColAlignment(M_LastCol, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(M_LastCol, 1)

				myform.MSHFlexGrid1.set_TextMatrix(0, M_LastCol + 1, "AMT")
				myform.MSHFlexGrid1.set_ColWidth(M_LastCol + 1, 1500)
				myform.MSHFlexGrid1.set_ColAlignment(M_LastCol + 1, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(M_LastCol + 1, 1)

				If i = UBound(M_Monthly) Then
					i = - 1
					M_LastRow = M_LastRow + 1
				End If
				If M_LastRow > UBound(M_Xp) Then Exit For
			Next 

			' TOTAL columns are added when M_Con has more than one slot or there is more than one
			' month label. Later code finds them at Cols - 4, counted from the end.
			If UBound(M_Con) > 0 Or UBound(M_Monthly) > 0 Then
				M_ChkTotal = 1
			Else
				M_ChkTotal = 0
			End If

			If Val(M_ChkTotal) > 0 Then
				M_LastCol = myform.MSHFlexGrid1.get_Cols()
				myform.MSHFlexGrid1.set_Cols(M_LastCol + 2)
				myform.MSHFlexGrid1.set_TextMatrix(0, M_LastCol, "TOTAL")
				myform.MSHFlexGrid1.set_ColWidth(M_LastCol, 1500)
				myform.MSHFlexGrid1.set_ColAlignment(M_LastCol, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(M_LastCol, 1)

				myform.MSHFlexGrid1.set_TextMatrix(0, M_LastCol + 1, "AMT")
				myform.MSHFlexGrid1.set_ColWidth(M_LastCol + 1, 1500)
				myform.MSHFlexGrid1.set_ColAlignment(M_LastCol + 1, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(M_LastCol + 1, 1)
			End If
			' These two columns are 1 twip wide and are filled per row with the grouping value
			' (Cols - 2) and the sort key (Cols - 1). They are removed at the end, so any column
			' added after them would shift both positions.
			M_LastCol = myform.MSHFlexGrid1.get_Cols()
			myform.MSHFlexGrid1.set_Cols(M_LastCol + 2)
			myform.MSHFlexGrid1.set_ColWidth(M_LastCol, 1)
			myform.MSHFlexGrid1.set_ColWidth(M_LastCol + 1, 1)
		Else
			myform.MSHFlexGrid1.Clear()
			myform.MSHFlexGrid1.Rows = 2
			myform.MSHFlexGrid1.set_Cols(1)
			If Val(P_Rt3) > 0 Then
				myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HEAD QTR. NAME")
			Else
				myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
			End If
			myform.MSHFlexGrid1.set_ColWidth(0, 3000)
			myform.MSHFlexGrid1.set_ColAlignment(0, 1)
			myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

			' Yearly headers read like "APR 23-MAR 24". They are built from the same format as
			' M_Mnth in the query loop, so each year's records match their own column.
			For i = LBound(M_Con) To UBound(M_Con) - 1
				Dim M_Mon1 As Object
				M_Mon1 = Format(M_ConCdt1(i), "MMM yy") & "-" & Format(M_ConCdt2(i), "MMM yy")
				M_LastCol = myform.MSHFlexGrid1.get_Cols()
				myform.MSHFlexGrid1.set_Cols(M_LastCol + 2)

				myform.MSHFlexGrid1.set_TextMatrix(0, M_LastCol, UCase(M_Mon1))
				myform.MSHFlexGrid1.set_ColWidth(M_LastCol, 2000)
				myform.MSHFlexGrid1.set_ColAlignment(M_LastCol, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(M_LastCol, 1)
				myform.MSHFlexGrid1.set_ColData(M_LastCol, i + 1)

				myform.MSHFlexGrid1.set_TextMatrix(0, M_LastCol + 1, "AMT")
				myform.MSHFlexGrid1.set_ColWidth(M_LastCol + 1, 1800)
				myform.MSHFlexGrid1.set_ColAlignment(M_LastCol + 1, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(M_LastCol + 1, 1)
				myform.MSHFlexGrid1.set_ColData(M_LastCol + 1, i + 1)

			Next 
			' Here the TOTAL pair depends only on M_Con having more than one slot.
			If UBound(M_Con) > 0 Then
				M_ChkTotal = 1
			Else
				M_ChkTotal = 0
			End If

			If Val(M_ChkTotal) > 0 Then
				M_LastCol = myform.MSHFlexGrid1.get_Cols()
				myform.MSHFlexGrid1.set_Cols(M_LastCol + 2)
				myform.MSHFlexGrid1.set_TextMatrix(0, M_LastCol, "TOTAL")
				myform.MSHFlexGrid1.set_ColWidth(M_LastCol, 1500)
				myform.MSHFlexGrid1.set_ColAlignment(M_LastCol, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(M_LastCol, 1)

				myform.MSHFlexGrid1.set_TextMatrix(0, M_LastCol + 1, "AMT")
				myform.MSHFlexGrid1.set_ColWidth(M_LastCol + 1, 1500)
				myform.MSHFlexGrid1.set_ColAlignment(M_LastCol + 1, 7)
				myform.MSHFlexGrid1.set_ColAlignmentFixed(M_LastCol + 1, 1)
			End If
			M_LastCol = myform.MSHFlexGrid1.get_Cols()
			myform.MSHFlexGrid1.set_Cols(M_LastCol + 2)
			myform.MSHFlexGrid1.set_ColWidth(M_LastCol, 1)
			myform.MSHFlexGrid1.set_ColWidth(M_LastCol + 1, 1)
		End If
		' Maps the report's day and month onto each year's range. p_Dt1 and p_Dt2 become the
		' MM/dd/yyyy strings placed inside the # date literals of the queries.
		For j = LBound(M_Con) To UBound(M_Con) - 1
			Dim M_Mn As Object
			M_Mn = Format(cdt1, "MM")
			Dim M_Dt As Object
			M_Dt = Format(cdt1, "dd")
			Dim M_Yr As Object
			M_Yr = Format(M_ConCdt1(j), "yyyy")
			Dim M_Mn2 As Object
			M_Mn2 = Format(cdt2, "MM")
			Dim M_d As Object
			M_d = Format(cdt2, "dd")
			Dim M_y As Object
			M_y = Format(M_ConCdt2(j), "yyyy")
			Dim Bdt1 As Date
			Bdt1 = DateSerial(M_Yr, M_Mn, M_Dt)
			' If the year runs 1 Apr 2022 to 31 Mar 2023 and the report starts 1 May, Bdt1 is 1
			' May 2022. If the report starts 1 Feb, DateSerial gives 1 Feb 2022, which is before
			' the year start, so a year is added to give 1 Feb 2023.
			If Bdt1 < M_ConCdt1(j) Then Bdt1 = DateAdd("yyyy", 1, Bdt1)
			p_Dt1 = Format(Bdt1, "MM/dd/yyyy")
			Dim Bdt2 As Date
			' The end date always takes the calendar year of the year's end date, with no matching
			' adjustment. A 31 Jan report end therefore gives 31 Jan 2023 for the year above.
			Bdt2 = DateSerial(M_y, M_Mn2, M_d)
			p_Dt2 = Format(Bdt2, "MM/dd/yyyy")
			' In yearly mode this label is written into every row's Smonth, so all records of this
			' year fall into the column headed with the same text.
			M_Mnth = Format(M_ConCdt1(j), "MMM yy") & "-" & Format(M_ConCdt2(j), "MMM yy")

			Dim BlankHqr As String
			Dim BlankQ As String
			Dim BlankP As String
			Dim Querystr As String

			' BlankP is type '1' and requires pcode 0 and Pno1 0. It is only ever combined by
			' UNION with one of the two other queries.
			BlankP = "Select '1' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Sale.Invdate As Sdate,'' As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where sale.pcode = (0) And Product.Pno1 = (0) Group By product.groupname,SM.pname,district.districtname,Product.Pname,Sale.Invdate"
			' Each branch builds BlankHqr (type '2', from Sale) and BlankQ (type '3', from
			' Transferout) with the same columns. They differ only in filters, so the UNION lines
			' up column for column.
			If Val(P_Rt44) = 1 Then

				If LTrim(RTrim(groupnme)) <> "" And LTrim(RTrim(P_THQR)) <> "" Then
					If Val(P_Rt2) > 0 Then
						' Monthly queries compute Smonth with Access Format(...,'MMM YY') and keep
						' only months listed in sqlstr, so each record goes to its own month
						' column rather than to the year's range. p_Dt1 and p_Dt2 are not used on
						' this path.
						BlankHqr = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode)  LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") and product.groupname In (" & groupnme & ")  And Format(Sale.Invdate,'MMM YY') In (" & sqlstr & ") Group By product.groupname,SM.pname,district.districtname,Product.Pname,Sale.Invdate"

						BlankQ = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") And Format(Transferout.Invdate,'MMM YY') In (" & sqlstr & ") Group By product.groupname,SM.pname,district.districtname,Product.Pname,Transferout.Invdate"
					Else
						' Yearly queries use a Between on the mapped dates and put the literal
						' year label in Smonth. Amount is quantity times rate minus discount,
						' summed per group, product, salesperson, district and invoice date.
						BlankHqr = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Sale.Invdate As Sdate,'" & M_Mnth & "' As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode)  LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") and product.groupname In (" & groupnme & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Product.Pname,Sale.Invdate"
						BlankQ = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Transferout.Invdate As Sdate,'" & M_Mnth & "' As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") and product.groupname In (" & groupnme & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Product.Pname,Transferout.Invdate"
					End If
				Else
					If Val(P_Rt2) > 0 Then
						BlankHqr = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode)  LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM YY') In (" & sqlstr & ") Group By product.groupname,SM.pname,district.districtname,Product.Pname,Sale.Invdate"
						BlankQ = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM YY') In (" & sqlstr & ") Group By product.groupname,SM.pname,district.districtname,Product.Pname,Transferout.Invdate"
					Else
						BlankHqr = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Sale.Invdate As Sdate,'" & M_Mnth & "' As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode)  LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Product.Pname,Sale.Invdate"
						BlankQ = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Transferout.Invdate As Sdate,'" & M_Mnth & "' As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Product.Pname,Transferout.Invdate"
					End If
				End If
			ElseIf Val(P_Rt55) = 1 Then
				' The salesperson filter matches SM.pname, the party joined through
				' sale.salespersonno. The group filter in the branch above matches
				' product.groupname instead.
				If LTrim(RTrim(spnme)) <> "" And LTrim(RTrim(P_THQR)) <> "" Then
					If Val(P_Rt2) > 0 Then
						BlankHqr = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode)  LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") and SM.pname In (" & spnme & ") And Format(Sale.Invdate,'MMM YY') In (" & sqlstr & ") Group By product.groupname,SM.pname,district.districtname,Product.Pname,Sale.Invdate"
						BlankQ = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") and SM.pname In (" & spnme & ") And Format(Transferout.Invdate,'MMM YY') In (" & sqlstr & ") Group By product.groupname,SM.pname,district.districtname,Product.Pname,Transferout.Invdate"
					Else
						BlankHqr = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Sale.Invdate As Sdate,'" & M_Mnth & "' As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode)  LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") and SM.pname In (" & spnme & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Product.Pname,Sale.Invdate"
						BlankQ = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Transferout.Invdate As Sdate,'" & M_Mnth & "' As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") and SM.pname In (" & spnme & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Product.Pname,Transferout.Invdate"
					End If

				Else
					If Val(P_Rt2) > 0 Then
						BlankHqr = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode)  LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM YY') In (" & sqlstr & ") Group By product.groupname,SM.pname,district.districtname,Product.Pname,Sale.Invdate"
						BlankQ = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM YY') In (" & sqlstr & ") Group By product.groupname,SM.pname,district.districtname,Product.Pname,Transferout.Invdate"
					Else
						BlankHqr = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Sale.Invdate As Sdate,'" & M_Mnth & "' As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode)  LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Product.Pname,Sale.Invdate"
						BlankQ = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Transferout.Invdate As Sdate,'" & M_Mnth & "' As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Product.Pname,Transferout.Invdate"
					End If


				End If
			Else
				' With neither group nor salesperson grouping chosen, only the district list
				' narrows the rows. An empty P_THQR removes every filter except the dates.
				If LTrim(RTrim(P_THQR)) <> "" Then
					If Val(P_Rt2) > 0 Then
						BlankHqr = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode)  LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") And Format(Sale.Invdate,'MMM YY') In (" & sqlstr & ") Group By product.groupname,SM.pname,district.districtname,Product.Pname,Sale.Invdate"
						BlankQ = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") And Format(Transferout.Invdate,'MMM YY') In (" & sqlstr & ") Group By product.groupname,SM.pname,district.districtname,Product.Pname,Transferout.Invdate"
					Else
						BlankHqr = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Sale.Invdate As Sdate,'" & M_Mnth & "' As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode)  LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Product.Pname,Sale.Invdate"
						BlankQ = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Transferout.Invdate As Sdate,'" & M_Mnth & "' As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where district.districtname In (" & P_THQR & ") And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Product.Pname,Transferout.Invdate"
					End If


				Else
					If Val(P_Rt2) > 0 Then
						BlankHqr = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Sale.Invdate As Sdate,Format(Sale.Invdate,'MMM YY') As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode)  LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM YY') In (" & sqlstr & ") Group By product.groupname,SM.pname,district.districtname,Product.Pname,Sale.Invdate"
						BlankQ = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Transferout.Invdate As Sdate,Format(Transferout.Invdate,'MMM YY') As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM YY') In (" & sqlstr & ") Group By product.groupname,SM.pname,district.districtname,Product.Pname,Transferout.Invdate"
					Else
						BlankHqr = "Select '2' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Sale.Invdate As Sdate,'" & M_Mnth & "' As Smonth, Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.Quantity * Saledetail.Rate-Saledetail.discount) As Amount From ((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode)  LEFT JOIN party AS SM ON sale.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Product.Pname,Sale.Invdate"
						BlankQ = "Select '3' As Type,product.groupname as grpname,SM.pname as partyname,district.districtname As Hqr,Product.Pname As Product,Transferout.Invdate As Sdate,'" & M_Mnth & "' As Smonth, Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate-Transferoutdetail.discount) As Amount From ((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN party AS SM ON Transferout.salespersonno = SM.pcode) LEFT JOIN District On Party.Partydistrict = district.districtno Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Group By product.groupname,SM.pname,district.districtname,Product.Pname,Transferout.Invdate"
					End If
				End If
			End If
			' 1 combines BlankP with sales and 2 combines it with transfer-outs, while 3 takes
			' sales and transfer-outs together. Any other value leaves Querystr without a new
			' query.
			If P_RTYPE = 1 Then
				Querystr = "" & BlankP & " UNION " & BlankHqr & ""
			ElseIf P_RTYPE = 2 Then
				Querystr = "" & BlankP & " UNION " & BlankQ & ""
			ElseIf P_RTYPE = 3 Then
				Querystr = "" & BlankHqr & " UNION " & BlankQ & ""
			End If

			' Rows must arrive ordered by grouping value, because a new grid row is started only
			' when the key changes. A P_Rt3 of 1 is always taken by this first test, so the later
			' Or P_Rt3 parts never decide a branch.
			If Val(P_Rt1) = 1 Or Val(P_Rt3) = 1 Then
				frstxn.Open(Querystr & " Order By Hqr,Product", M_Con(j), ADODB.CursorTypeEnum.adOpenStatic)
			ElseIf Val(P_Rt44) = 1 Or Val(P_Rt3) = 1 Then
				frstxn.Open(Querystr & " Order By grpname,Product", M_Con(j), ADODB.CursorTypeEnum.adOpenStatic)
			ElseIf Val(P_Rt55) = 1 Or Val(P_Rt3) = 1 Then
				frstxn.Open(Querystr & " Order By partyname,Product", M_Con(j), ADODB.CursorTypeEnum.adOpenStatic)
			Else
				frstxn.Open("" & Querystr & " Order By Product", M_Con(j), ADODB.CursorTypeEnum.adOpenStatic)
			End If
			M_Qtr = frstxn.RecordCount

			If M_Qtr > 0 Then
				Do While frstxn.EOF = False
					' M_HQR is the grouping value, shown later as a yellow heading. It stays empty
					' when P_Rt3 > 0 or no grouping flag is 1, and then no headings or subtotals
					' are inserted.
					If Val(P_Rt1) = 1 And Val(P_Rt3) = 0 Then
						If Not IsDBNull(frstxn.Fields("Hqr").Value) Then
							M_HQR = frstxn.Fields("Hqr").Value
						Else
							M_HQR = "BLANK HQR"
						End If
					ElseIf Val(P_Rt44) = 1 And Val(P_Rt3) = 0 Then
						If Not IsDBNull(frstxn.Fields("grpname").Value) Then
							M_HQR = frstxn.Fields("grpname").Value
						Else
							M_HQR = "BLANK GROUP"
						End If
					ElseIf Val(P_Rt55) = 1 And Val(P_Rt3) = 0 Then
						If Not IsDBNull(frstxn.Fields("partyname").Value) Then
							M_HQR = frstxn.Fields("partyname").Value
						Else
							M_HQR = "BLANK SALESPERSON"
						End If
					Else
						M_HQR = ""
					End If
					' M_HQR1 is the row label. When P_Rt3 > 0 it is the grouping value itself,
					' giving one summary row per headquarters, group or salesperson; otherwise it
					' is the product name.
					If Val(P_Rt3) > 0 Then
						If Val(P_Rt1) = 1 Then
							If Not IsDBNull(frstxn.Fields("Hqr").Value) Then
								M_HQR1 = frstxn.Fields("Hqr").Value
							Else
								M_HQR1 = "BLANK HQR"
							End If
						ElseIf Val(P_Rt44) = 1 Then
							If Not IsDBNull(frstxn.Fields("grpname").Value) Then
								M_HQR1 = frstxn.Fields("grpname").Value
							Else
								M_HQR1 = "BLANK GROUP"
							End If
						ElseIf Val(P_Rt55) = 1 Then
							If Not IsDBNull(frstxn.Fields("partyname").Value) Then
								M_HQR1 = frstxn.Fields("partyname").Value
							Else
								M_HQR1 = "BLANK SALESPERSON"
							End If
						End If
					Else
						If Not IsDBNull(frstxn.Fields("Product").Value) Then
							M_HQR1 = frstxn.Fields("Product").Value
						Else
							M_HQR1 = ""
						End If
					End If
					Curgrp = M_HQR & M_HQR1
					' Prevgrp carries over from one year to the next, so the same key read from
					' two databases usually makes two grid rows. The merge pass after sorting
					' joins them.
					If Curgrp <> Prevgrp Then
						M_Row1 = myform.MSHFlexGrid1.Rows
						myform.MSHFlexGrid1.Rows = M_Row1 + 1
						myform.MSHFlexGrid1.set_TextMatrix(M_Row1, 0, M_HQR1)

						' Seeds the new row with "0.00" under each AMT header and "0" elsewhere,
						' so the additions below always start from a number.
						For M_LastCol = 1 To myform.MSHFlexGrid1.get_Cols() - 1
							Dim M_MNAM1 As Object
							M_MNAM1 = myform.MSHFlexGrid1.get_TextMatrix(0, M_LastCol)
							If M_MNAM1 = "AMT" Then
								myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_LastCol, "0.00")
							Else
								myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_LastCol, "0")
							End If
						Next 
					End If
					Prevgrp = Curgrp
					M_MNAM = frstxn.Fields("Smonth").Value
					If Not IsDBNull(frstxn.Fields("Qty").Value) Then
						M_Qty = frstxn.Fields("Qty").Value
					Else
						M_Qty = 0
					End If
					If Not IsDBNull(frstxn.Fields("Amount").Value) Then
						M_Amt = Format(frstxn.Fields("Amount").Value, "########0.00")
					Else
						M_Amt = 0
					End If
					' Looks up the column whose header matches Smonth, ignoring case. The amount
					' goes into the column just to its right.
					For M_LastCol = 1 To myform.MSHFlexGrid1.get_Cols() - 1
						If UCase(M_MNAM) = UCase(myform.MSHFlexGrid1.get_TextMatrix(0, M_LastCol)) Then
							M_Col = M_LastCol
							Exit For
						End If
					Next 
					' M_Row1 stays 0 until the first row is created, which keeps quantities out of
					' header row 0.
					If M_Row1 <> 0 Then
						myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_Col, Val(myform.MSHFlexGrid1.get_TextMatrix(M_Row1, M_Col)) + Val(M_Qty))
						myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_Col + 1, Val(myform.MSHFlexGrid1.get_TextMatrix(M_Row1, M_Col + 1)) + Val(M_Amt))
					End If
					' With four month pairs plus TOTAL, Cols is 13: the TOTAL pair sits at 9 and
					' 10 and the trailing columns at 11 and 12. So Cols - 4 is 9, and M_Col1 + 2
					' and + 3 reach the trailing columns whether or not TOTAL exists.
					M_Col1 = myform.MSHFlexGrid1.get_Cols() - 4

					If M_Row1 <> 0 Then
						If Val(M_ChkTotal) > 0 Then
							myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_Col1, Val(myform.MSHFlexGrid1.get_TextMatrix(M_Row1, M_Col1)) + Val(M_Qty))
							myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_Col1 + 1, Val(myform.MSHFlexGrid1.get_TextMatrix(M_Row1, M_Col1 + 1)) + Val(M_Amt))
						End If
					End If
					myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_Col1 + 2, M_HQR)
					myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_Col1 + 3, M_HQR & M_HQR1)
					frstxn.MoveNext()
				Loop
			End If
			frstxn.Close()
		Next 

		myform.MSHFlexGrid1.FixedRows = 1
		myform.MSHFlexGrid1.Col = myform.MSHFlexGrid1.get_Cols() - 1
		' Sort 1 is the generic ascending sort on the sort-key column, so rows with the same
		' grouping value and label become neighbours below the fixed header row.
		myform.MSHFlexGrid1.Sort = 1
		Dim lastrow As Object
		lastrow = myform.MSHFlexGrid1.Rows - 1
		Dim lastcol As Object
		lastcol = myform.MSHFlexGrid1.get_Cols() - 1
		' TotRate holds one running sum per column. It first gathers grand totals, and is later
		' reset per group for the subtotals.
		Dim TotRate(lastcol) As Object

		Dim RowName, PrevRowName, PrevHqr As Object
		Dim RowPosition As Object
		Dim QtrNo As Object
		Dim MTot, grpno As Object

		' Walks upward so that deleting a row leaves the rows still to be visited unchanged. Row 1
		' is left out of the walk.
		For M_Row = lastrow To 2 Step -1
			For M_Col = 1 To myform.MSHFlexGrid1.get_Cols() - 1
				' Every data row is added to TotRate before any merge, so each row counts exactly
				' once in the grand total.
				TotRate(M_Col) = Val(TotRate(M_Col)) + Val(myform.MSHFlexGrid1.get_TextMatrix(M_Row, M_Col))
			Next
			RowName = myform.MSHFlexGrid1.get_TextMatrix(M_Row, 0)
			M_Col1 = myform.MSHFlexGrid1.get_Cols() - 2
			M_HQR = myform.MSHFlexGrid1.get_TextMatrix(M_Row, M_Col1)
			' MTot counts the heading, blank and subtotal rows that the insertion pass will need.
			' QtrNo and grpno count distinct row names seen so far.
			If M_HQR <> PrevHqr Then
				If QtrNo > 1 Then
					MTot = MTot + 1
				End If
				If QtrNo > 0 Then
					MTot = MTot + 1
				End If
				MTot = MTot + 1
			End If
			' A new name resets FCol, so the first row of a name is kept. FCol = 5 after each row
			' makes the next row with the same name merge into it.
			If RowName <> PrevRowName Then
				RowPosition = M_Row
				FCol = 0
				grpno = grpno + 1
				QtrNo = QtrNo + 1
			End If
			PrevRowName = myform.MSHFlexGrid1.get_TextMatrix(M_Row, 0)
			M_Col1 = myform.MSHFlexGrid1.get_Cols() - 2
			PrevHqr = myform.MSHFlexGrid1.get_TextMatrix(M_Row, M_Col1)
			' Adds the upper row into the kept row for columns 1 to Cols - 3, skipping the two
			' trailing columns. For rows A, A, B, B at 2 to 5, row 4 folds into 5 and row 2 folds
			' into 3, leaving two rows.
			If FCol > 0 Then
				For M_Col = 1 To myform.MSHFlexGrid1.get_Cols() - 3
					myform.MSHFlexGrid1.set_TextMatrix(RowPosition, M_Col, Val(myform.MSHFlexGrid1.get_TextMatrix(RowPosition, M_Col)) + Val(myform.MSHFlexGrid1.get_TextMatrix(M_Row, M_Col)))
					If myform.MSHFlexGrid1.get_TextMatrix(0, M_Col) = "AMT" Then
						myform.MSHFlexGrid1.set_TextMatrix(RowPosition, M_Col, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(RowPosition, M_Col)), "########0.00"))
					End If
				Next
				' Moves the merged row to the bottom and cuts it off. The kept row then moves up
				' one place, so RowPosition follows it.
				myform.MSHFlexGrid1.set_RowPosition(M_Row, myform.MSHFlexGrid1.Rows - 1)
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows - 1
				RowPosition = RowPosition - 1
			End If
			FCol = 5
		Next 

		' With more than one distinct name, a blank row and a TOTAL row with the grand sums are
		' appended. Their grouping column is empty, so the insertion pass skips them.
		If grpno > 1 Then
			M_Row1 = myform.MSHFlexGrid1.Rows
			myform.MSHFlexGrid1.Rows = M_Row1 + 1
			M_Row1 = myform.MSHFlexGrid1.Rows
			myform.MSHFlexGrid1.Rows = M_Row1 + 1
			myform.MSHFlexGrid1.set_TextMatrix(M_Row1, 0, "TOTAL")
			For M_Col = 1 To myform.MSHFlexGrid1.get_Cols() - 3
				If myform.MSHFlexGrid1.get_TextMatrix(0, M_Col) = "AMT" Then
					myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_Col, Format(Val(TotRate(M_Col)), "########0.00"))
				Else
					myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_Col, Val(TotRate(M_Col)))
				End If
			Next 
		End If

		If QtrNo > 1 Then
			MTot = MTot + 1
		End If

		' Cr is fixed below, but each inserted row pushes data further down. These extra blank
		' rows lengthen the walk so that pushed-down data rows are still reached. The blank rows
		' themselves are skipped because their grouping column is empty.
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + MTot

		Dim Cr As Object
		Cr = myform.MSHFlexGrid1.Rows - 1

		M_HQR = ""
		PrevHqr = ""
		grpno = 0
		MTot = 0
		' Rows with an empty grouping column are passed over. So when M_HQR was empty for every
		' record, this pass inserts nothing.
		For M_Row = 2 To Cr - 1
			M_Col1 = myform.MSHFlexGrid1.get_Cols() - 2
			If LTrim(RTrim(myform.MSHFlexGrid1.get_TextMatrix(M_Row, M_Col1))) <> "" Then
				M_HQR = myform.MSHFlexGrid1.get_TextMatrix(M_Row, M_Col1)
				RowPosition = M_Row

				If M_HQR <> PrevHqr Then
					' When the previous group had more than one row, its subtotal is appended and
					' moved to RowPosition, just above the current data row. The label depends on
					' which grouping flag is 1.
					If grpno > 1 Then
						If Val(P_Rt1) = 1 Then
							M_Row1 = myform.MSHFlexGrid1.Rows
							myform.MSHFlexGrid1.Rows = M_Row1 + 1
							myform.MSHFlexGrid1.set_TextMatrix(M_Row1, 0, "HQR TOTAL")
						ElseIf Val(P_Rt44) = 1 Then
							M_Row1 = myform.MSHFlexGrid1.Rows
							myform.MSHFlexGrid1.Rows = M_Row1 + 1
							myform.MSHFlexGrid1.set_TextMatrix(M_Row1, 0, "GROUP TOTAL")
						ElseIf Val(P_Rt55) = 1 Then
							M_Row1 = myform.MSHFlexGrid1.Rows
							myform.MSHFlexGrid1.Rows = M_Row1 + 1
							myform.MSHFlexGrid1.set_TextMatrix(M_Row1, 0, "SALESPERSON TOTAL")
						End If
						For M_Col = 1 To myform.MSHFlexGrid1.get_Cols() - 3
							If myform.MSHFlexGrid1.get_TextMatrix(0, M_Col) = "AMT" Then
								myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_Col, Format(Val(TotRate(M_Col)), "########0.00"))
							Else
								myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_Col, Val(TotRate(M_Col)))
							End If
						Next 
						myform.MSHFlexGrid1.set_RowPosition(M_Row1, RowPosition)
						RowPosition = RowPosition + 1
					End If
					' A blank row separates groups. It is not added before the first heading,
					' because grpno is still 0 there.
					If grpno > 0 Then
						M_Row1 = myform.MSHFlexGrid1.Rows
						myform.MSHFlexGrid1.Rows = M_Row1 + 1
						myform.MSHFlexGrid1.set_RowPosition(M_Row1, RowPosition)
						RowPosition = RowPosition + 1
					End If
					' Each inserted row is appended and then moved to RowPosition, pushing the
					' current data row down by one; RowPosition + 1 keeps pointing at that data
					' row.
					M_Row1 = myform.MSHFlexGrid1.Rows
					myform.MSHFlexGrid1.Rows = M_Row1 + 1
					myform.MSHFlexGrid1.set_TextMatrix(M_Row1, 0, M_HQR)
					myform.MSHFlexGrid1.Row = M_Row1
					myform.MSHFlexGrid1.Col = 0
					myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
					myform.MSHFlexGrid1.set_RowPosition(M_Row1, RowPosition)
					RowPosition = RowPosition + 1
					grpno = 0
					MTot = MTot + 1
					For M_Col = 1 To myform.MSHFlexGrid1.get_Cols() - 1
						TotRate(M_Col) = 0
					Next 
				End If

				' Reads the group from the data row at its new position, adds the row to the
				' group's sums, and sets M_Row so the loop continues below it.
				M_Col1 = myform.MSHFlexGrid1.get_Cols() - 2
				PrevHqr = myform.MSHFlexGrid1.get_TextMatrix(RowPosition, M_Col1)
				For M_Col = 1 To myform.MSHFlexGrid1.get_Cols() - 3
					TotRate(M_Col) = Val(TotRate(M_Col)) + Val(myform.MSHFlexGrid1.get_TextMatrix(RowPosition, M_Col))
				Next
				grpno = grpno + 1
				M_Row = RowPosition
			End If
		Next 

		' The last group gets its subtotal here, but only when it has more than one row and more
		' than one heading was inserted. The row goes two rows above the end of the grid as it
		' stood before this append.
		If grpno > 1 And Val(P_Rt1) > 0 And Val(MTot) > 1 Then
			RowPosition = myform.MSHFlexGrid1.Rows - 2
			M_Row1 = myform.MSHFlexGrid1.Rows
			myform.MSHFlexGrid1.Rows = M_Row1 + 1
			myform.MSHFlexGrid1.set_TextMatrix(M_Row1, 0, "HQR TOTAL")
			For M_Col = 1 To myform.MSHFlexGrid1.get_Cols() - 3
				If myform.MSHFlexGrid1.get_TextMatrix(0, M_Col) = "AMT" Then
					myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_Col, Format(Val(TotRate(M_Col)), "########0.00"))
				Else
					myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_Col, Val(TotRate(M_Col)))
				End If
			Next 
			myform.MSHFlexGrid1.set_RowPosition(M_Row1, RowPosition)
			RowPosition = RowPosition + 1
		ElseIf grpno > 1 And Val(P_Rt44) > 0 And Val(MTot) > 1 Then
			RowPosition = myform.MSHFlexGrid1.Rows - 2
			M_Row1 = myform.MSHFlexGrid1.Rows
			myform.MSHFlexGrid1.Rows = M_Row1 + 1
			myform.MSHFlexGrid1.set_TextMatrix(M_Row1, 0, "GROUP TOTAL")
			For M_Col = 1 To myform.MSHFlexGrid1.get_Cols() - 3
				If myform.MSHFlexGrid1.get_TextMatrix(0, M_Col) = "AMT" Then
					myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_Col, Format(Val(TotRate(M_Col)), "########0.00"))
				Else
					myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_Col, Val(TotRate(M_Col)))
				End If
			Next 
			myform.MSHFlexGrid1.set_RowPosition(M_Row1, RowPosition)
			RowPosition = RowPosition + 1
		ElseIf grpno > 1 And Val(P_Rt55) > 0 And Val(MTot) > 1 Then
			RowPosition = myform.MSHFlexGrid1.Rows - 2
			M_Row1 = myform.MSHFlexGrid1.Rows
			myform.MSHFlexGrid1.Rows = M_Row1 + 1
			myform.MSHFlexGrid1.set_TextMatrix(M_Row1, 0, "SALESPERSON TOTAL")
			For M_Col = 1 To myform.MSHFlexGrid1.get_Cols() - 3
				If myform.MSHFlexGrid1.get_TextMatrix(0, M_Col) = "AMT" Then
					myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_Col, Format(Val(TotRate(M_Col)), "########0.00"))
				Else
					myform.MSHFlexGrid1.set_TextMatrix(M_Row1, M_Col, Val(TotRate(M_Col)))
				End If
			Next 
			myform.MSHFlexGrid1.set_RowPosition(M_Row1, RowPosition)
			RowPosition = RowPosition + 1
		End If
		' Quantity and TOTAL headers get a "(Q)" suffix. The AMT headers are left as they are.
		For M_Col = 1 To myform.MSHFlexGrid1.get_Cols() - 3
			If myform.MSHFlexGrid1.get_TextMatrix(0, M_Col) <> "AMT" Then
				myform.MSHFlexGrid1.set_TextMatrix(0, M_Col, myform.MSHFlexGrid1.get_TextMatrix(0, M_Col) & "(Q)")
			End If
		Next 

		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		myform.MSHFlexGrid1.FixedRows = 1
		' Drops the two trailing key columns once sorting, merging and grouping no longer need
		' them.
		myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() - 2)
		myform.MSHFlexGrid1.Row = 1
		myform.MSHFlexGrid1.Col = 1
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
		myform.Label3.text = P_NarrationP
		myform.text = P_NarrationP1
		myform.mshflexgrid1.fixedrows = 1
		If mdbtransaction.State = 1 Then
			mdbtransaction.Close()
		End If
		' The log receives the form caption and at most the first 200 characters of the narration
		' label.
		WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, loginoperator)

	End Sub
End Class
