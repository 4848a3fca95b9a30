' Builds a party-wise purchase register in a form's flex grid. It writes one row for each party of
' account type 2 that has purchases in the date range and passes a minimum-gross filter, then a
' grand-total row. Parties of account type 20 act as tax accounts, and each gets a five-column
' block. Every purchase detail line is run through the rows of its tax plan, and the computed tax
' is credited to the account that each plan row names. Per-party arrays and scalars are cleared
' around each written row, while the g-prefixed arrays and the t-prefixed scalars keep running for
' the total row. All queries share one ADODB connection, which is opened first and closed before
' the row index is returned and the user log is written.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Partial Public Class EvneVex

	''' <summary>
	''' Returns the grid row index just past the total row. JS is the first grid row to fill, and
	''' p_Dt1/p_Dt2 bound the date column named by choicedate. Textv is the minimum gross per party,
	''' where 0 disables the filter. calon picks how the net column is computed, and paz sizes the
	''' per-account arrays.
	''' </summary>
	Function MR_PurchaseRegisterParty(ByVal myform As Object, ByVal constring As Object, ByVal paz As Object, ByVal JS As Object, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, ByVal cdt1 As Object, ByVal cdt2 As Object, ByVal Textv As Object, ByVal calon As Object, ByVal choicedate As Object, ByVal loginoperator As Object) As Long
		' Any failing statement is skipped and execution carries on. A failed query, or a DBNull
		' used in arithmetic, leaves the affected cell or total unchanged instead of stopping the
		' report.
		On Error Resume Next
		Dim NAME, amt, gamt, TAX, gTAX, act_tot, gact_tot, tot, gtot, nf, gnf As Object
		Dim j, shtsub1, stotal, cdisc, frieght, otheradj, Exciseamt, roundedoff, freeamt, tot1 As Object
		Dim minamt, d, abc, promedcode, medcode, tpcode, sno, ppcode, partyname, prodisctot, m As Object
		Dim discamt1, amtcst, tax1, dd1, ddfree, prate, Dise, AddTax As Object
		Dim subamt, basetax, twork5, ED, FD, GD, less1, rateamt, discamt, subdisc, twork As Object
		Dim i, tcdisc, tfrieght, totheradj, troundedoff, Exciseamount, gpuramt, ii, pr As Object
		Dim myerrorlog As New clsPmsErrorLog
		Dim mycon As New ADODB.Connection
		mycon.Open(constring)
		Dim rsgrd As New ADODB.Recordset
		Dim rsc As New ADODB.Recordset
		Dim rsm As New ADODB.Recordset
		Dim rssc As New ADODB.Recordset
		Dim rs As New ADODB.Recordset
		Dim myrs As New ADODB.Recordset
		Dim rstax As New ADODB.Recordset
		Dim quer1 As New ADODB.Recordset
		Dim rs1 As New ADODB.Recordset
		Dim rs8 As New ADODB.Recordset
		' These arrays are indexed from 1 by account position in rsgrd. The output loops read one
		' index past the last account, so if paz is smaller than that, the out-of-range reads fail
		' and are skipped.
		ReDim NAME(paz)
		ReDim amt(paz)
		ReDim gamt(paz)
		ReDim TAX(paz)
		ReDim gTAX(paz)
		ReDim act_tot(paz)
		ReDim gact_tot(paz)
		ReDim tot(paz)
		ReDim gtot(paz)
		ReDim nf(paz)
		ReDim gnf(paz)
		If rsgrd.State = 1 Then rsgrd.Close()
		' Tax-account parties, ordered by pcode; this order fixes both the array index and the
		' column block of each account.
		rsgrd.Open("select party.* from party where accounttype=20 order by pcode", mycon, ADODB.CursorTypeEnum.adOpenStatic)
		If rsgrd.RecordCount > 0 Then rsgrd.MoveFirst()

		' Report rows come from parties of account type 2, in name order.
		rsc.Open("select party.* from party where accounttype=2 order by pname", mycon, ADODB.CursorTypeEnum.adOpenStatic)
		If rsc.RecordCount > 0 Then rsc.MoveFirst()

		If rsgrd.State = 1 Then rsgrd.Close()
		rsgrd.Open("select party.* from party where accounttype=20 order by pcode", mycon, ADODB.CursorTypeEnum.adOpenStatic)
		If rsgrd.RecordCount > 0 Then rsgrd.MoveFirst()

		' Only the current (first) parameter row is read, for medicinecode.
		rsm.Open("select * from parameter", mycon, ADODB.CursorTypeEnum.adOpenStatic)

		j = JS
		shtsub1 = 0
		stotal = 0
		Dim sttot As Double
		Dim puramt As Double = 0
		sttot = 0
		cdisc = 0
		frieght = 0
		otheradj = 0
		Dim tdisc As Double = 0
		Exciseamt = 0
		roundedoff = 0
		freeamt = 0
		tot1 = 0
		Dim taxable, amount, subamt1, sutot1, gsubamt1, gsutot1, mnmrp As Double
		minamt = Textv

		' Grand totals are cleared once for the whole run; the per-party arrays are cleared inside
		' the party loop instead.
		d = 1
		If rsgrd.RecordCount > 0 Then
			rsgrd.MoveFirst()
			Do While Not rsgrd.EOF
				gamt(d) = 0
				gTAX(d) = 0
				gnf(d) = 0
				gact_tot(d) = 0
				gtot(d) = 0
				d = d + 1
				rsgrd.MoveNext()
			Loop
		End If

		abc = ""
		promedcode = ""
		medcode = 0
		' A non-empty medicinecode sets medcode to 1, and that fixed code is then written in the
		' last column of every party row; otherwise that column is built per party from product
		' pack values.
		If Not IsDBNull(rsm.Fields.Item("medicinecode").Value) Then
			If Len(rsm.Fields.Item("medicinecode").Value) > 0 Then
				promedcode = LTrim(RTrim(rsm.Fields.Item("medicinecode").Value))
				medcode = 1
			End If
		End If

		Dim t1 As Double
		While Not rsc.EOF
			tpcode = rsc.Fields.Item("pcode").Value
			If rssc.State = 1 Then rssc.Close()
			' choicedate is spliced in as the date column name, and the dates are wrapped in #
			' delimiters as date literals. rs8 uses the same filter, so the threshold and bill
			' count match the invoices looped here.
			rssc.Open("select purchase.* from purchase where ((" + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & (" #) and pcode=" & LTrim(RTrim(Str(tpcode))) & ")"), mycon, ADODB.CursorTypeEnum.adOpenStatic)

			If rs8.State = 1 Then rs8.Close()
			rs8.Open("select sum(gross) as aa1, count(*) as nobill from purchase where ((" + choicedate + " between # " & p_Dt1 & "# and # " & p_Dt2 & (" #) and pcode=" & LTrim(RTrim(Str(tpcode))) & ")"), mycon, ADODB.CursorTypeEnum.adOpenStatic)

			If rssc.RecordCount > 0 Then rssc.MoveFirst()

			' Reset for each party. This also leaves d one past the last account, and the output
			' loop below uses that as its bound.
			d = 1
			If rsgrd.RecordCount > 0 Then
				rsgrd.MoveFirst()
				Do While Not rsgrd.EOF
					NAME(d) = rsgrd.Fields.Item("pname").Value
					amt(d) = 0
					TAX(d) = 0
					act_tot(d) = 0
					tot(d) = 0
					nf(d) = 0
					d = d + 1
					rsgrd.MoveNext()
				Loop
			End If

			' And binds tighter than Or, so this reads (minamt > 0 And gross >= minamt) Or minamt
			' = 0. With minamt 5000, a party whose purchases sum to 4800 gets no row, and a null
			' sum counts as 0.
			If minamt > 0 And IIf(Not IsDBNull(rs8.Fields.Item("aa1").Value), rs8.Fields.Item("aa1").Value, 0) >= minamt Or minamt = 0 Then
				Do While Not rssc.EOF
					sno = rssc.Fields.Item("sno").Value
					ppcode = rssc.Fields.Item("pcode").Value
					If quer1.State = 1 Then quer1.Close()
					' quer1 is reused later for the tax-account lookup, so the purchase party's
					' details must be written to the grid here, before the detail loop.
					quer1.Open("select * from party where pcode=" & ppcode, mycon, ADODB.CursorTypeEnum.adOpenStatic)
					If quer1.RecordCount > 0 Then
						partyname = ""
						partyname = partyname + quer1.Fields.Item("pname").Value
						If Len(LTrim(RTrim(quer1.Fields.Item("city").Value))) > 0 Then
							partyname = partyname + ", " + quer1.Fields.Item("city").Value
						End If
						myform.MSHFlexGrid1.set_TextMatrix(j, 0, partyname)

						If rs1.State = 1 Then rs1.Close()
						rs1.Open("select * from district where districtno=" & quer1.Fields.Item("partydistrict").Value, mycon, ADODB.CursorTypeEnum.adOpenStatic)
						If rs1.RecordCount > 0 Then
							myform.MSHFlexGrid1.set_TextMatrix(j, 3, rs1.Fields.Item("districtname").Value)
						End If
						myform.MSHFlexGrid1.set_TextMatrix(j, 1, quer1.Fields.Item("address1").Value)
						myform.MSHFlexGrid1.set_TextMatrix(j, 2, quer1.Fields.Item("address2").Value)
						' When the district is found, column 3 is written twice, and the city
						' value is the one left in the cell.
						myform.MSHFlexGrid1.set_TextMatrix(j, 3, quer1.Fields.Item("city").Value)
						myform.MSHFlexGrid1.set_TextMatrix(j, 4, quer1.Fields.Item("dlno").Value)
						myform.MSHFlexGrid1.set_TextMatrix(j, 5, quer1.Fields.Item("bstno").Value)
						myform.MSHFlexGrid1.set_TextMatrix(j, 6, quer1.Fields.Item("cstno").Value)
					Else
						myform.MSHFlexGrid1.set_TextMatrix(j, 0, "  ")
						myform.MSHFlexGrid1.set_TextMatrix(j, 1, "  ")
						myform.MSHFlexGrid1.set_TextMatrix(j, 2, "  ")
						myform.MSHFlexGrid1.set_TextMatrix(j, 3, "  ")
						myform.MSHFlexGrid1.set_TextMatrix(j, 4, "  ")
						myform.MSHFlexGrid1.set_TextMatrix(j, 5, "  ")
						myform.MSHFlexGrid1.set_TextMatrix(j, 6, "  ")
					End If

					' Per-party invoice totals. stotal, prodisctot and Exciseamt go to columns 7
					' to 9 and are zeroed after the row, while sttot, tdisc and Exciseamount keep
					' running for the total row. Each invoice's total plus kotamt is rounded to
					' two decimals before it is added.
					prodisctot = prodisctot + rssc.Fields.Item("proddis").Value
					stotal = stotal + Format(rssc.Fields.Item("total").Value + rssc.Fields.Item("kotamt").Value, "#########0.00")
					tdisc = tdisc + rssc.Fields.Item("proddis").Value
					sttot = sttot + Format(rssc.Fields.Item("total").Value + rssc.Fields.Item("kotamt").Value, "#########0.00")
					Exciseamt = Exciseamt + rssc.Fields.Item("exciseamt").Value
					roundedoff = roundedoff + rssc.Fields.Item("roundedoff").Value
					m = 7

					If rs.State = 1 Then rs.Close()
					rs.Open("select purchasedetail.* from purchasedetail  where sno ='" & LTrim(RTrim(sno)) & "'", mycon, ADODB.CursorTypeEnum.adOpenStatic)
					If rs.RecordCount > 0 Then rs.MoveFirst()

					Do While Not rs.EOF
						discamt1 = rs.Fields.Item("discountamount").Value
						amtcst = 0
						tax1 = rs.Fields.Item("taxper").Value
						dd1 = rs.Fields.Item("qtybilled").Value
						ddfree = rs.Fields.Item("qtyfree").Value
						prate = rs.Fields.Item("purchaserate").Value
						Dise = rs.Fields.Item("discountper").Value
						Dim orgmrp As Object = 0
						orgmrp = rs.Fields.Item("orgmrp").Value
						' orgmrp is used when it is non-zero, otherwise mrp; mnmrp is the price
						' used by the MRP-based tax cases below.
						If Val(orgmrp & "") <> 0 Then
							mnmrp = orgmrp
						Else
							mnmrp = rs.Fields.Item("mrp").Value
						End If
						' Per-unit addition, added to the base only when the plan row taxes on
						' rate.
						AddTax = rs.Fields.Item("Excise").Value + rs.Fields.Item("CstSuffered").Value
						' Free quantity valued at purchase rate; it is reported in column 10 and
						' summed for the total row.
						freeamt = freeamt + prate * ddfree

						If myrs.State = 1 Then myrs.Close()
						' Each line's taxper names a tax plan whose rows are applied in orderby
						' sequence. A row can build on the previous row's tax through subamt, so
						' this order matters.
						myrs.Open("select taxplan.* from taxplan where taxname ='" & LTrim(RTrim(tax1)) & "' order by orderby", mycon, ADODB.CursorTypeEnum.adOpenStatic)
						If myrs.RecordCount > 0 Then myrs.MoveFirst()

						' Reset for each detail line, so tax from one line never carries into the
						' next.
						taxable = 0
						amount = 0
						subamt = 0
						basetax = 0
						amtcst = 0
						twork5 = 0
						t1 = 0

						Do While Not myrs.EOF
							ED = myrs.Fields.Item("taxonrate").Value
							FD = myrs.Fields.Item("taxonfree").Value
							GD = myrs.Fields.Item("calculateon").Value
							less1 = myrs.Fields.Item("lessperonamt").Value

							' taxonrate picks the base: 1 is purchase rate times quantity, 2 is
							' MRP times quantity, and 3 is MRP with the row's percent backed out.
							' taxonfree adds the free quantity to the base.
							If ED = 1 Then
								If FD = False Then
									twork5 = prate * dd1
									rateamt = prate * dd1
								Else
									twork5 = prate * (dd1 + ddfree)
									rateamt = prate * dd1
								End If

								If discamt > 0 Then
									discamt1 = discamt
								Else
									' The discount is taken on the billed quantity only. Rate 10
									' with 5 billed and 1 free, and taxonfree set, gives a base of
									' 60 but a discount of 10% of 50, which is 5.
									discamt1 = rateamt * Dise / 100
								End If
							Else
								If ED = 2 Then
									If FD = False Then
										twork5 = mnmrp * dd1
									Else
										twork5 = mnmrp * (dd1 + ddfree)
									End If
									discamt1 = 0
								ElseIf ED = 3 Then
									If FD = False Then
										' Backs the tax out of MRP: with MRP 112 and percent 12,
										' the unit base is 100/112 × 112 = 100. No discount
										' applies to MRP-based bases.
										twork5 = ((100 / (100 + Val(myrs.Fields.Item("percent").Value)) * mnmrp)) * dd1
									Else
										twork5 = ((100 / (100 + Val(myrs.Fields.Item("percent").Value)) * mnmrp)) * (dd1 + ddfree)
									End If
									discamt1 = 0
								End If
							End If

							' calculateon 2 uses the base alone. Otherwise the previous plan row's
							' tax, still held in subamt, is added, so this row taxes on top of it.
							If GD = 2 Then
								twork5 = twork5
							Else
								twork5 = twork5 + subamt
							End If

							' lessperonamt abates the base by that percentage; for example, 100
							' with 40 becomes 60.
							If less1 <> 0 Then
								twork5 = twork5 - (twork5 * less1 / 100)
							End If

							If ED = 1 Then
								If AddTax <> 0 Then
									twork5 = twork5 + (AddTax * dd1)
								End If
							End If
							If subdisc > 0 Then
								discamt1 = discamt1 - (discamt1 * subdisc / 100)
							End If

							' Cleared only after the base above has taken the previous row's tax,
							' so subamt then holds just this row's tax.
							subamt = 0

							twork = twork5
							amount = twork
							' Rows with a negative percent are skipped entirely, account credit
							' included. taxsur 2 charges this row on an earlier tax instead of the
							' goods value: basetax when calculateon is 2, otherwise the
							' accumulated amtcst.
							If Val(myrs.Fields.Item("percent").Value) >= 0 Then
								If myrs.Fields.Item("taxsur").Value = 2 Then
									If GD = 2 Then
										amount = basetax
									Else
										amount = amtcst
									End If
								End If

								' afterbefore 1 deducts the discount before the percent is
								' applied; otherwise the percent applies to the undiscounted
								' amount. With base 50, discount 5 and 5%, the tax is 2.25 on a
								' taxable 45 when set, or 2.50 on 50 when not.
								If myrs.Fields.Item("afterbefore").Value = 1 Then
									' taxsur 3 subtracts its amount from twork and tracks it in t1
									' rather than subamt, so the tax credited to the account for
									' this row is zero.
									If myrs.Fields.Item("taxsur").Value = 3 Then
										t1 = amtcst - t1 + ((amount - discamt1) * myrs.Fields.Item("percent").Value / 100)
										twork = twork - ((amount - discamt1) * myrs.Fields.Item("percent").Value / 100)
									Else
										amtcst = amtcst - t1 + ((amount - discamt1) * myrs.Fields.Item("percent").Value / 100)
										subamt = subamt + ((amount - discamt1) * myrs.Fields.Item("percent").Value / 100)
										twork = twork + ((amount - discamt1) * myrs.Fields.Item("percent").Value / 100)
										taxable = amount - discamt1
									End If
								Else
									If myrs.Fields.Item("taxsur").Value = 3 Then
										t1 = amtcst - t1 + ((amount - discamt1) * myrs.Fields.Item("percent").Value / 100)
										twork = twork - ((amount - discamt1) * myrs.Fields.Item("percent").Value / 100)
									Else
										amtcst = amtcst - t1 + ((amount) * myrs.Fields.Item("percent").Value / 100)
										subamt = subamt + ((amount) * myrs.Fields.Item("percent").Value / 100)
										twork = twork + ((amount) * myrs.Fields.Item("percent").Value / 100)
										taxable = amount
									End If
								End If

								' basetax keeps the first non-zero tax of the line, for later
								' taxsur 2 rows with calculateon 2.
								If basetax = 0 Then basetax = subamt
								If myrs.Fields.Item("taxsur").Value = 1 Then
									amount = twork
								ElseIf myrs.Fields.Item("taxsur").Value = 3 Then
									amount = twork
								End If

								If quer1.State = 1 Then quer1.Close()
								' The plan row's account pcode is resolved to a party name, and
								' that name is compared against each tax account; only a matching
								' block's accumulators receive this row's values.
								quer1.Open("select * from party where pcode=" & myrs.Fields.Item("account").Value, mycon, ADODB.CursorTypeEnum.adOpenStatic)

								d = 1
								If rsgrd.RecordCount > 0 Then rsgrd.MoveFirst()
								Do While Not rsgrd.EOF
									' Matching is by pname, so two tax accounts with the same name
									' would both be credited.
									If quer1.State = 1 AndAlso Not quer1.EOF AndAlso quer1.Fields.Item("pname").Value = rsgrd.Fields.Item("pname").Value Then
										amt(d) = amt(d) + Format(subamt, "########0.00")
										gamt(d) = gamt(d) + Format(subamt, "########0.00")
										TAX(d) = TAX(d) + Format(taxable, "#########0.00")
										gTAX(d) = gTAX(d) + Format(taxable, "#########0.00")
										tot(d) = tot(d) + Format(rs.Fields.Item("total").Value, "########0.00")
										gtot(d) = gtot(d) + Format(rs.Fields.Item("total").Value, "########0.00")
										act_tot(d) = act_tot(d) + Format(rs.Fields.Item("total").Value + rs.Fields.Item("excisecstamt").Value - rs.Fields.Item("discountamount").Value, "########0.00")
										gact_tot(d) = gact_tot(d) + Format(rs.Fields.Item("total").Value + rs.Fields.Item("excisecstamt").Value - rs.Fields.Item("discountamount").Value, "########0.00")
										' calon picks the net figure: 1 is the line total plus
										' tax, 2 is the total adjusted by excise/CST and discount
										' plus tax, and any other value is taxable plus tax.
										If calon = 1 Then
											nf(d) = nf(d) + Format(rs.Fields.Item("total").Value + subamt, "#########0.00")
											gnf(d) = gnf(d) + Format(rs.Fields.Item("total").Value + subamt, "#########0.00")
										ElseIf calon = 2 Then
											nf(d) = nf(d) + Format(rs.Fields.Item("total").Value + rs.Fields.Item("excisecstamt").Value - rs.Fields.Item("discountamount").Value + subamt, "#########0.00")
											gnf(d) = gnf(d) + Format(rs.Fields.Item("total").Value + rs.Fields.Item("excisecstamt").Value - rs.Fields.Item("discountamount").Value + subamt, "#########0.00")
										Else
											nf(d) = nf(d) + Format(taxable + subamt, "#########0.00")
											gnf(d) = gnf(d) + Format(taxable + subamt, "#########0.00")
										End If
									End If

									d = d + 1
									rsgrd.MoveNext()
								Loop
							End If
							myrs.MoveNext()
						Loop
						rs.MoveNext()
					Loop

					i = i + 1
					' Invoice-level charges, kept per party and grand. The per-party ones are
					' written after the account blocks and then zeroed.
					cdisc = cdisc + rssc.Fields.Item("cashdiscountamount").Value
					tcdisc = tcdisc + rssc.Fields.Item("cashdiscountamount").Value
					frieght = frieght + rssc.Fields.Item("frieght").Value
					tfrieght = tfrieght + rssc.Fields.Item("frieght").Value
					otheradj = otheradj + rssc.Fields.Item("otheradj").Value
					totheradj = totheradj + rssc.Fields.Item("otheradj").Value
					troundedoff = troundedoff + rssc.Fields.Item("roundedoff").Value
					Exciseamount = Exciseamount + rssc.Fields.Item("exciseamt").Value
					puramt = puramt + rssc.Fields.Item("gross").Value
					gpuramt = gpuramt + rssc.Fields.Item("gross").Value

					rssc.MoveNext()
				Loop
				' A party that passes the threshold but has no purchases in range gets no row.
				If rssc.RecordCount > 0 Then
					myform.MSHFlexGrid1.set_TextMatrix(j, 7, Format(stotal, "########0.00"))
					myform.MSHFlexGrid1.set_TextMatrix(j, 8, Format(Exciseamt, "########0.00"))
					myform.MSHFlexGrid1.set_TextMatrix(j, 9, Format(prodisctot, "########0.00"))
					myform.MSHFlexGrid1.set_TextMatrix(j, 10, Format(freeamt, "########0.00"))
					tot1 = tot1 + freeamt
					freeamt = 0
					stotal = 0
					prodisctot = 0
					Exciseamt = 0
					If rsgrd.RecordCount > 0 Then rsgrd.MoveFirst()
					m = 10
					i = 1
					ii = i
					' Writes five columns per account, starting at column 11: total, adjusted
					' total, taxable, tax, net. The loop runs through index d, one past the last
					' account.
					Do While ii <= d
						myform.MSHFlexGrid1.set_TextMatrix(j, m + i, Format(tot(ii), "########0.00"))
						myform.MSHFlexGrid1.set_TextMatrix(j, m + i + 1, Format(act_tot(ii), "########0.00"))
						myform.MSHFlexGrid1.set_TextMatrix(j, m + i + 2, Format(TAX(ii), "########0.00"))
						myform.MSHFlexGrid1.set_TextMatrix(j, m + i + 3, Format(amt(ii), "########0.00"))
						myform.MSHFlexGrid1.set_TextMatrix(j, m + i + 4, Format(nf(ii), "########0.00"))
						' subamt1 sums the taxable amounts and sutot1 sums the tax across all
						' accounts for the party.
						subamt1 = subamt1 + TAX(ii)
						sutot1 = sutot1 + amt(ii)
						ii = ii + 1
						i = i + 5
					Loop
					' Steps back one block, so the invoice-level columns start where the block for
					' index d began. With three accounts, d is 4 and the blocks cover columns 11
					' to 30. Cash discount then lands in 26, followed by freight, other
					' adjustment, round-off, gross, taxable, tax, their sum, bill count and the
					' pack list in 35.
					i = i - 5
					myform.MSHFlexGrid1.set_TextMatrix(j, m + i, Format(cdisc, "########0.00"))
					cdisc = 0
					i = i + 1
					myform.MSHFlexGrid1.set_TextMatrix(j, m + i, Format(frieght, "########0.00"))
					frieght = 0
					i = i + 1
					myform.MSHFlexGrid1.set_TextMatrix(j, m + i, Format(otheradj, "########0.00"))
					otheradj = 0
					i = i + 1
					myform.MSHFlexGrid1.set_TextMatrix(j, m + i, Format(roundedoff, "########0.00"))
					roundedoff = 0
					i = i + 1
					myform.MSHFlexGrid1.set_TextMatrix(j, m + i, Format(puramt, "########0.00"))
					puramt = 0
					i = i + 1
					myform.MSHFlexGrid1.set_TextMatrix(j, m + i, Format(subamt1, "########0.00"))
					gsubamt1 = gsubamt1 + subamt1
					i = i + 1
					myform.MSHFlexGrid1.set_TextMatrix(j, m + i, Format(sutot1, "########0.00"))
					gsutot1 = gsutot1 + sutot1
					i = i + 1
					myform.MSHFlexGrid1.set_TextMatrix(j, m + i, Format(subamt1 + sutot1, "########0.00"))
					shtsub1 = shtsub1 + Format(subamt1 + sutot1, "########0.00")
					i = i + 1
					myform.MSHFlexGrid1.set_TextMatrix(j, m + i, rs8.Fields.Item("nobill").Value)

					' Without a configured code, the last column lists the party's product packs
					' in pno1 order, taken from all of its purchases with no date filter.
					If medcode = 0 Then
						promedcode = ""
						pr = "SELECT DISTINCT purchasedetail.pno1, product.prodpack FROM (purchasedetail LEFT JOIN product ON purchasedetail.pno1=product.pno1) LEFT JOIN purchase ON purchasedetail.sno=purchase.sno Where purchase.Pcode= " & Str(tpcode) & " ORDER BY purchasedetail.pno1"
						If rstax.State = 1 Then rstax.Close()
						rstax.Open(pr, mycon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
						If rstax.RecordCount > 0 Then
							rstax.MoveFirst()
							abc = ""
							Do While Not rstax.EOF
								' Nulls are skipped, and a pack equal to the one just appended is
								' not repeated. Because rows are in pno1 order, the same pack can
								' still reappear later in the list.
								If abc <> IIf(Not IsDBNull(rstax.Fields.Item("PRODPACK").Value), rstax.Fields.Item("PRODPACK").Value, "") And Not IsDBNull(rstax.Fields.Item("PRODPACK").Value) Then
									If promedcode = "" Then
										promedcode = promedcode + rstax.Fields.Item("PRODPACK").Value
									Else
										promedcode = promedcode + "," + rstax.Fields.Item("PRODPACK").Value
									End If
									abc = ""
									abc = rstax.Fields.Item("PRODPACK").Value
								End If
								rstax.MoveNext()
							Loop
						End If
					End If

					i = i + 1
					myform.MSHFlexGrid1.set_TextMatrix(j, m + i, promedcode)
					subamt1 = 0
					sutot1 = 0
					' The grid grows by one row per written party, so j moves on to a fresh row.
					myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
					j = j + 1
				End If
			End If
			rsc.MoveNext()
		End While
		' Two rows are added. The first stays blank, and the totals go into j - 1, the second.
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		j = j + 1
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		j = j + 1
		myform.MSHFlexGrid1.Row = j

		myform.MSHFlexGrid1.col = 0
		' The yellow cell is at row j, column 0, while the TOTAL label goes in row j - 1.
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		myform.MSHFlexGrid1.set_TextMatrix(j - 1, 0, "TOTAL")

		myform.MSHFlexGrid1.Row = j
		myform.MSHFlexGrid1.col = 7
		myform.MSHFlexGrid1.set_TextMatrix(j - 1, 7, Format(sttot, "########0.00"))

		myform.MSHFlexGrid1.Row = j
		myform.MSHFlexGrid1.col = 8
		myform.MSHFlexGrid1.set_TextMatrix(j - 1, 8, Format(Exciseamount, "########0.00"))

		myform.MSHFlexGrid1.Row = j
		myform.MSHFlexGrid1.col = 9
		myform.MSHFlexGrid1.set_TextMatrix(j - 1, 9, Format(tdisc, "########0.00"))

		myform.MSHFlexGrid1.Row = j
		myform.MSHFlexGrid1.col = 10
		myform.MSHFlexGrid1.set_TextMatrix(j - 1, 10, Format(tot1, "########0.00"))

		' The grand-total blocks use the same layout and the same d bound as the party rows,
		' including the one-block step-back below.
		If rsgrd.RecordCount > 0 Then rsgrd.MoveFirst()
		m = 10
		i = 1
		ii = i
		Do While ii <= d
			myform.MSHFlexGrid1.set_TextMatrix(j - 1, m + i, Format(gtot(ii), "########0.00"))
			myform.MSHFlexGrid1.set_TextMatrix(j - 1, m + i + 1, Format(gact_tot(ii), "########0.00"))
			myform.MSHFlexGrid1.set_TextMatrix(j - 1, m + i + 2, Format(gTAX(ii), "########0.00"))
			myform.MSHFlexGrid1.set_TextMatrix(j - 1, m + i + 3, Format(gamt(ii), "########0.00"))
			myform.MSHFlexGrid1.set_TextMatrix(j - 1, m + i + 4, Format(gnf(ii), "########0.00"))
			ii = ii + 1
			i = i + 5
		Loop
		i = i - 5
		myform.MSHFlexGrid1.Row = j
		myform.MSHFlexGrid1.col = m + i
		myform.MSHFlexGrid1.set_TextMatrix(j - 1, m + i, Format(tcdisc, "########0.00"))
		i = i + 1
		myform.MSHFlexGrid1.set_TextMatrix(j - 1, m + i, Format(tfrieght, "########0.00"))
		i = i + 1
		myform.MSHFlexGrid1.set_TextMatrix(j - 1, m + i, Format(totheradj, "########0.00"))
		i = i + 1
		myform.MSHFlexGrid1.set_TextMatrix(j - 1, m + i, Format(troundedoff, "########0.00"))
		i = i + 1
		myform.MSHFlexGrid1.set_TextMatrix(j - 1, m + i, Format(gpuramt, "########0.00"))
		i = i + 1
		myform.MSHFlexGrid1.set_TextMatrix(j - 1, m + i, Format(gsubamt1, "########0.00"))
		i = i + 1
		myform.MSHFlexGrid1.set_TextMatrix(j - 1, m + i, Format(gsutot1, "########0.00"))
		i = i + 1
		myform.MSHFlexGrid1.set_TextMatrix(j - 1, m + i, Format(shtsub1, "########0.00"))
		If mycon.State = 1 Then mycon.Close()
		' Returns the row just past the total row; the user log write below still runs after the
		' return value is set.
		MR_PurchaseRegisterParty = j
		WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, loginoperator)
	End Function
End Class
