' Builds a per-party loyalty summary in the form's MSHFlexGrid1, one row per party with total
' amount, reward points, reward amount and city. Each loyaltysetting row drives a sales query
' limited to the parties in p_tprod, the P_Dt1..P_Dt2 range and the setting's own fdate..tdate
' window. Qualifying results go into the shared temp1 table as a party code plus amount, points
' and reward. invwise chooses whether the slab is tested on a party's total per setting (0) or on
' each invoice (1). A progress display opens on the first setting and is polled on the rest, and
' that polling can end the method before any grid is built.
Imports ADODB
Imports EvneVex.SK_ModGlobal
Imports System.Math
Imports System.Data.OleDb
Imports EvneVex.clsPmsErrorLog

Partial Public Class EvneVex
	Public Sub LoyaltyDetailSummary(ByVal myform As Object, ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String, ByVal cdt1 As DateTime, ByVal cdt2 As DateTime, ByVal p_tprod As String, ByVal invwise As Integer, ByVal Loginoperator As String)
		On Error Resume Next
		Dim pmserrorlog As New clsPmsErrorLog
		Dim conAccount As New ADODB.Connection
		conAccount.Open(constring)
		' The grid is emptied before the slow work starts, so a previous report is not left on
		' screen while the settings are processed.
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		
		Dim SqlStr As String
		Dim msg As String
		Dim title As String
		Dim subsql As String
		Dim ps As Integer
		Dim formhide As Integer
		
		If formhide = 0 Then
			myform.Show()
		Else
			myform.Hide()
		End If
		myform.text = "Loyalty Program, Loyalty Detail Summary"
		' .NET Font objects are immutable, so making the label bold means building a new Font with
		' the same name and size.
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString(), CSng(myform.Label3.Font.size), System.Drawing.FontStyle.Bold)
		myform.label3.text = "Loyalty Program, Loyalty Summary From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		
		Dim rec7 As Integer
		Dim t_q As Long
		Dim x_fdate As String
		Dim x_tdate As String
		Dim x_vdt1 As String
		Dim pcode As Long
		Dim spcode As Long
		Dim slabRs As Double
		Dim incrementer As Double
		Dim totitemthr As Integer
		Dim Rstloyaltysetting As New ADODB.Recordset
		Dim Rstsale As New ADODB.Recordset
		
		slabRs = 0
		totitemthr = 0
		incrementer = 0
		' temp1 is the scratch table shared with the detail report. Clearing it first keeps
		' earlier rows out of these totals.
		SqlStr = "delete * from temp1"
		conAccount.Execute(SqlStr)
		SqlStr = "Select * from loyaltysetting"
		Rstloyaltysetting = Nothing
		Rstloyaltysetting = New ADODB.Recordset
		' Cursor type 2 is adOpenDynamic, the same cursor the detail report opens its settings
		' with.
		Rstloyaltysetting.Open(SqlStr, conAccount, 2)
		While Not Rstloyaltysetting.EOF
			If formhide = 0 Then
				' AbsolutePosition is 1 on the first setting, which opens the progress display and
				' keeps its handle in ps. On later settings pmsProcessStatus is polled with that
				' handle; a True result closes the recordset and connection and returns without a
				' grid, leaving temp1 partly filled.
				rec7 = Rstloyaltysetting.AbsolutePosition
				t_q = rec7
				msg = "Loyalty Summary From - " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
				
				If Val(t_q) = 1 Then
					ps = pmsSetProcess("Please Wait !!! Preparing Report.....", msg)
				Else
					If pmsProcessStatus(ps, "") Then
						Rstloyaltysetting.Close()
						conAccount.Close()
						Exit Sub
					End If
				End If
				title = "Gathering Information....."
			End If
			x_fdate = Format(CDate(Rstloyaltysetting.Fields("fdate").Value), "MM/dd/yy")
			x_tdate = Format(CDate(Rstloyaltysetting.Fields("tdate").Value), "MM/dd/yy")
			
			If P_Dt1 < x_fdate Then
				x_vdt1 = x_fdate
			Else
				x_vdt1 = P_Dt1
			End If
			
			If UCase(LTrim(RTrim(Rstloyaltysetting.Fields("ApplyOn").Value))) = "AMOUNT" Then
				
				subsql = ""
				' invwise 0 groups by party only, so the slab is tested on a party's total spend
				' on the group or product in the window. invwise 1 also groups by invoice, so each
				' invoice is tested alone. Any other value leaves subsql empty.
				If invwise = 0 Then
					' gno is tested first. A setting with neither gno nor pno1 positive adds
					' nothing.
					If Rstloyaltysetting.Fields("gno").Value > 0 Then
						
						subsql = "select sale.pcode,sum(saledetail.amount-saledetail.discount) as amt,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & " where sale.pcode in (" & p_tprod & ") and  (" & Rstloyaltysetting.Fields("gno").Value & " <>  0" & " and " & Rstloyaltysetting.Fields("pno1").Value & " = 0  )  and  sale.invdate between # " & P_Dt1 & " # and # " & P_Dt2 & " # and sale.invdate >= # " & x_fdate & " # and sale.invdate <= # " & x_tdate & " # and [group].gno=" & Rstloyaltysetting.Fields("gno").Value & " group by sale.pcode order by pcode"
					ElseIf Rstloyaltysetting.Fields("pno1").Value > 0 Then
						
						subsql = "select sale.pcode,sum(saledetail.amount-saledetail.discount) as amt,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & " where sale.pcode in (" & p_tprod & ") and  (" & Rstloyaltysetting.Fields("gno").Value & " = 0  and " & Rstloyaltysetting.Fields("pno1").Value & " <> 0 ) and  sale.invdate between # " & P_Dt1 & " # and # " & P_Dt2 & " # and sale.invdate >= # " & x_fdate & " # and        sale.invdate <= # " & x_tdate & " # and Product.pno1=" & Rstloyaltysetting.Fields("pno1").Value & "  group by sale.pcode order by pcode"
					End If
				ElseIf invwise = 1 Then
					If Rstloyaltysetting.Fields("gno").Value > 0 Then
						
						subsql = "select sale.pcode,sale.invno,[group].groupname,sum(saledetail.amount-saledetail.discount) as amt,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & " where sale.pcode in (" & p_tprod & ") and  (" & Rstloyaltysetting.Fields("gno").Value & " <>  0" & " and " & Rstloyaltysetting.Fields("pno1").Value & " = 0  )  and  sale.invdate between # " & P_Dt1 & " # and # " & P_Dt2 & " # and sale.invdate >= # " & x_fdate & " # and sale.invdate <= # " & x_tdate & " # and [group].gno=" & Rstloyaltysetting.Fields("gno").Value & " group by sale.pcode,sale.invno,[group].groupname order by pcode"
					ElseIf Rstloyaltysetting.Fields("pno1").Value > 0 Then
						
						subsql = "select sale.pcode,sale.invno,Product.pname,sum(saledetail.amount-saledetail.discount) as amt,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & " where sale.pcode in (" & p_tprod & ") and  (" & Rstloyaltysetting.Fields("gno").Value & " = 0  and " & Rstloyaltysetting.Fields("pno1").Value & " <> 0 ) and  sale.invdate between # " & P_Dt1 & " # and # " & P_Dt2 & " # and sale.invdate >= # " & x_fdate & " # and        sale.invdate <= # " & x_tdate & " # and Product.pno1=" & Rstloyaltysetting.Fields("pno1").Value & "  group by sale.pcode,sale.invno,Product.pname order by pcode"
					End If
				End If
				
				If subsql <> "" Then
					Rstsale = Nothing
					Rstsale = New ADODB.Recordset
					Rstsale.Open(subsql, conAccount, 2)
					slabRs = 0
					totitemthr = 0
					incrementer = 0
					pcode = 0
					spcode = 0
					
					Do While Not Rstsale.EOF
						pcode = Rstsale.Fields("pcode").Value
						' The accumulators are zeroed for every row, so each insert carries one
						' row's figures. Party totals come from the grouped query at the end.
						slabRs = 0
						totitemthr = 0
						incrementer = 0
						' The test is strictly greater, so an amount equal to slabRs earns
						' nothing.
						If Val(Rstsale.Fields("amt").Value) > Val(Rstloyaltysetting.Fields("slabRs").Value) Then
							slabRs = slabRs + Val(Rstsale.Fields("Gross2").Value)
							' CLng rounds both values to whole numbers before dividing, and Int
							' drops the fraction. Example: amt 1249.6 and slabRs 500 give 1250 /
							' 500 = 2.5, so 2 points, and with AmtPerPoint 2 the reward is 4.
							totitemthr = totitemthr + Int(Val(CLng(Val(Rstsale.Fields("amt").Value)) / CLng(Val(Rstloyaltysetting.Fields("slabRs").Value))))
							incrementer = incrementer + Val(totitemthr * Val(Rstloyaltysetting.Fields("AmtPerPoint").Value))
						End If
						spcode = Rstsale.Fields("pcode").Value
						
						If Val(Rstsale.Fields("amt").Value) > Val(Rstloyaltysetting.Fields("slabRs").Value) Then
							' Only the party code and the three figures are stored, so with
							' invwise 1 the invoice number is dropped and the final query merges a
							' party's qualifying invoices. Example with slabRs 500: invoices of
							' 300 and 400 earn nothing one by one, but as a party total of 700
							' (invwise 0) they earn 1 point.
							SqlStr = "insert into temp1(dlong,pdouble1,pdouble2,pdouble3)values(" & Rstsale.Fields("pcode").Value & "," & slabRs & "," & totitemthr & "," & incrementer & ")"
							conAccount.Execute(SqlStr)
						End If
						Rstsale.MoveNext()
					Loop
				End If
				' State 1 is adStateOpen, so the recordset is closed only when it is actually open
				' before the reference is released.
				If IsNothing(Rstsale) = False Then
					If Rstsale.State = 1 Then
						Rstsale.Close()
					End If
					Rstsale = Nothing
				End If
			ElseIf UCase(LTrim(RTrim(Rstloyaltysetting.Fields("ApplyOn").Value))) = "INVOICE BILL" Then

				' Whole-invoice rule: there is no group or product filter, and the slab is tested
				' against the net amount gross2 rather than amount less discount.
				subsql = ""
				If invwise = 0 Then
					subsql = "select sale.pcode,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & " where sale.pcode in (" & p_tprod & ")  and  sale.invdate between # " & P_Dt1 & " # and # " & P_Dt2 & " # and sale.invdate >= # " & x_fdate & " # and        sale.invdate <= # " & x_tdate & " #  group by sale.pcode order by pcode"


				ElseIf invwise = 1 Then
					subsql = "select sale.pcode,sale.invno,sum(saledetail.netamount) as gross2 from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join [group] on product.groupname=[group].groupname " & " where sale.pcode in (" & p_tprod & ")  and  sale.invdate between # " & P_Dt1 & " # and # " & P_Dt2 & " # and sale.invdate >= # " & x_fdate & " # and        sale.invdate <= # " & x_tdate & " #  group by sale.pcode,sale.invno order by pcode"


				End If
				
				If subsql <> "" Then
					Rstsale = Nothing
					Rstsale = New ADODB.Recordset
					Rstsale.Open(subsql, conAccount, 2)
					slabRs = 0
					totitemthr = 0
					incrementer = 0
					pcode = 0
					spcode = 0
					
					Do While Not Rstsale.EOF
						pcode = Rstsale.Fields("pcode").Value
						slabRs = 0
						totitemthr = 0
						incrementer = 0
						If Val(Rstsale.Fields("gross2").Value) > Val(Rstloyaltysetting.Fields("slabRs").Value) Then
							slabRs = slabRs + Val(Rstsale.Fields("Gross2").Value)
							totitemthr = totitemthr + Int(Val(CLng(Val(Rstsale.Fields("gross2").Value)) / CLng(Val(Rstloyaltysetting.Fields("slabRs").Value))))
							incrementer = incrementer + Val(totitemthr * Val(Rstloyaltysetting.Fields("AmtPerPoint").Value))
						End If
						spcode = Rstsale.Fields("pcode").Value
						
						If Val(Rstsale.Fields("gross2").Value) > Val(Rstloyaltysetting.Fields("slabRs").Value) Then
							SqlStr = "insert into temp1(dlong,pdouble1,pdouble2,pdouble3)values(" & Rstsale.Fields("pcode").Value & "," & slabRs & "," & totitemthr & "," & incrementer & ")"
							conAccount.Execute(SqlStr)
						End If
						Rstsale.MoveNext()
					Loop
					
				End If
				If IsNothing(Rstsale) = False Then
					If Rstsale.State = 1 Then
						Rstsale.Close()
					End If
					Rstsale = Nothing
				End If
				
			End If
			Rstloyaltysetting.MoveNext()
		End While
		If IsNothing(Rstloyaltysetting) = False Then
			If Rstloyaltysetting.State = 1 Then
				Rstloyaltysetting.Close()
			End If
			Rstloyaltysetting = Nothing
		End If
		
		' Sums temp1 per party name, phone and city, so all settings and invoices of a party end
		' up in one row. Its six columns are the ones the header code labels 0 to 5.
		SqlStr = "select party.pname as PARTY,party.phone1 as [MOB NO],Format(sum(pdouble1),'########0.00') as [TOTAL AMT],Format(sum(pdouble2),'########0.00') AS [REWARD POINT],Format(sum(pdouble3),'########0.00') AS [REWARD AMT],PARTY.CITY from temp1 left join party on temp1.dlong=party.pcode group by party.pname ,party.phone1,party.city order by party.pname"
		Rstloyaltysetting = Nothing
		Rstloyaltysetting = New ADODB.Recordset
		Rstloyaltysetting.Open(SqlStr, conAccount, 2)
		If Not Rstloyaltysetting Is Nothing Then
			myform.MSHFlexGrid1.set_Cols(Rstloyaltysetting.Fields.Count)
			myform.MSHFlexGrid1.Rows = Rstloyaltysetting.RecordCount + 2
			myform.MSHFlexGrid1.FixedCols = 0
			myform.MSHFlexGrid1.Recordset = Rstloyaltysetting
		End If
		
		' The row inserted at index 0 becomes the fixed header once FixedRows is set to 1, pushing
		' the bound rows down by one.
		myform.MSHFlexGrid1.AddItem("New Row", 0)
		myform.MSHFlexGrid1.Fixedrows = 1
		myform.mshflexgrid1.set_textmatrix(0, 0, "PARTY NAME")
		myform.mshflexgrid1.set_colwidth(0, 2500)
		myform.mshflexgrid1.set_colalignment(0, 1)
		myform.mshflexgrid1.set_colalignmentfixed(0, 1)
		myform.mshflexgrid1.set_textmatrix(0, 1, "MOBILE NO")
		myform.mshflexgrid1.set_colwidth(1, 1500)
		myform.mshflexgrid1.set_colalignment(1, 7)
		myform.mshflexgrid1.set_colalignmentfixed(1, 7)
		myform.mshflexgrid1.set_textmatrix(0, 2, "TOTAL AMT")
		myform.mshflexgrid1.set_colwidth(2, 1500)
		myform.mshflexgrid1.set_colalignment(2, 7)
		myform.mshflexgrid1.set_colalignmentfixed(2, 7)
		myform.mshflexgrid1.set_textmatrix(0, 3, "REWARD POINT ")
		myform.mshflexgrid1.set_colwidth(3, 1600)
		myform.mshflexgrid1.set_colalignment(3, 7)
		myform.mshflexgrid1.set_colalignmentfixed(3, 7)
		myform.mshflexgrid1.set_textmatrix(0, 4, "REWARD AMT")
		myform.mshflexgrid1.set_colwidth(4, 1500)
		myform.mshflexgrid1.set_colalignment(4, 7)
		myform.mshflexgrid1.set_colalignmentfixed(4, 7)
		myform.mshflexgrid1.set_textmatrix(0, 5, "CITY")
		myform.mshflexgrid1.set_colwidth(5, 1500)
		myform.mshflexgrid1.set_colalignment(5, 1)
		myform.mshflexgrid1.set_colalignmentfixed(5, 1)
		
		' ps is the handle returned by pmsSetProcess on the first setting, passed back here once
		' the grid is built.
		pmsCloseProcess(ps)
		If IsNothing(Rstloyaltysetting) = False Then
			If Rstloyaltysetting.State = 1 Then
				Rstloyaltysetting.Close()
			End If
			Rstloyaltysetting = Nothing
		End If
		
		conAccount.Close()
		Rstloyaltysetting = Nothing
		Rstsale = Nothing
		System.GC.Collect()
	End Sub
	
End Class
