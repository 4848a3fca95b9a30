' Gathers the choices for a salesman-wise collection report and then hands them to the report
' builder. It fixes the date period, either from the company year row and a date dialog or from
' dates already set. It loads the bill series and runs a shared picker form for invoice types,
' salesmen, summary or detail, and report options, with an optional second pass for a party list.
' The picks become numeric flags and comma lists. These are pushed onto the caller's display stack
' in the same order they are passed to Sk_SalesmanwiseCollection_250310. The period fields cdt1
' and cdt2 are shared with the heading routine, which formats them into the title.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex
	
	Public Function Sk_SalesmanwiseCollection_250310_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		' Any runtime error is skipped and execution resumes at the next statement, so a failed
		' query or grid read leaves its variables at their defaults instead of stopping the
		' report.
		On Error Resume Next
		Dim clsobj As clsPmsErrorLog = New clsPmsErrorLog
		
		' Every exit path below closes this connection before returning.
		Dim tccn As ADODB.Connection = New ADODB.Connection
		tccn.Open(constring)
		
		' The target form is blanked before any dialog appears, so a cancelled run leaves an empty
		' grid and heading.
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.cols = 0
		myform.Label3.Text = ""
		myform.text = ""

		Dim fff, ii, jj, Collected, kk, ll, mm, nn, oo, pp, cnsum As Integer
		Dim prnsum, modesum, cusum As String
		Dim typsum, motsum, cnname, prname, fr1_chk, Ws_Dt, hdg As String
		Dim html4, Lpprintview, hno, hrep, locname, printdescription, opr, dt1, hcomp As String
		Dim mode_Currency, bno, misval, newscheme, newpartysel, newcitytown As String
		Dim rt1, rt2, lno, LorS, sta, cusrs, str, lword, curr As String
		Dim last, lnofrom As String
		Dim rcview, rnal, r4del, r4imp, r4sale, r4rt, r4stk, rs, rtl, jj1 As Integer
		Dim pcount, sb_cusrs, fr2_chk, fr3_chk, fr4_chk, fr5_chk, fr6_chk, fr4_2_chk, fr4_3_chk As Integer
		Dim ProcItems(), ProcValues(), ProcTypes() As Object
		Dim tcn, tcn1, tcn2, Top1, t1, tno, tray As String
		Dim rno, i, HdrCount As Integer
		Dim p, po, rc1, rc2, IvSpliting, IvSpliting_Mode, IvSpliting_RepMode As Integer
		Dim rstBillseries As New ADODB.Recordset
		Dim rstPartyfrom As New ADODB.Recordset
		Dim User_Fieldright, User_Fieldleft1 As String
		Dim frm As Object = myform
		' When the universal report dates are not in use, the company's financial year seeds cdt1
		' and cdt2 before the date dialog opens.
		If UseReportDateUniv = False Then
			Dim rsDate As ADODB.Recordset
			rsDate = New ADODB.Recordset
			
			sta = "SELECT yearfrom, yearto,prefix From company"
			rsDate.Open(sta, tccn, ADODB.CursorTypeEnum.adOpenStatic)
			
			cdt1 = rsDate.Fields("yearfrom").Value
			cdt1.AddDays(-1)
			cdt2 = rsDate.Fields("yearto").Value
			cdt2.AddDays(1)
			rsDate.Close()
			rsDate = Nothing
			' A return value of 5 from the date dialog is treated as cancel, and the function
			' returns Nothing without building anything.
			If SK_ModGlobal.Sk_CallDateDialog((constring), 0) = 5 Then
				tccn.Close()
				Exit Function
			End If
		Else
			' The unset Date value compares equal to "12:00:00 AM", so dates that were never set
			' also send the user to the dialog.
			If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
				If SK_ModGlobal.Sk_CallDateDialog((constring), 0) = 5 Then
					tccn.Close()
					Exit Function
				End If
			End If
		End If
		
		' dt1 and hdg hold the start and end dates as month-first text; for example, 5 March 2025
		' becomes "03/05/2025".
		dt1 = VB.Format(cdt1, "MM/dd/yyyy")
		hdg = VB.Format(cdt2, "MM/dd/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2
		If Not IsDate(cdt1) Then
			tccn.Close()
			Exit Function
		End If
		If Not IsDate(cdt2) Then
			tccn.Close()
			Exit Function
		End If
		
		' nn ends as the trimmed length of the first series name in name order, and is 0 when the
		' table is empty or that name is blank. That choice sets the option list and the meaning
		' of option rows 4 to 7.
		nn = 0
		rstBillseries = Nothing
		rstBillseries = New ADODB.Recordset
		rstBillseries.Open("Select * From Billseries Order By Seriesname", tccn, ADODB.CursorTypeEnum.adOpenStatic)
		cnsum = rstBillseries.RecordCount
		If cnsum > 0 Then
			cnname = rstBillseries.Fields("Seriesname").Value
			nn = Len(VB.Trim(cnname))
			' New Object(cnsum) gives cnsum+1 slots, so three series fill indices 0 to 2 and slot
			' 3 stays Nothing.
			ProcItems = New Object(cnsum) {}
			ProcValues = New Object(cnsum) {}
			ProcTypes = New Object(cnsum) {}
			kk = 0
			Do While Not rstBillseries.EOF
				ProcItems(kk) = rstBillseries.Fields("Seriesname").Value
				ProcValues(kk) = " "
				ProcTypes(kk) = " "
				kk = kk + 1
				rstBillseries.MoveNext()
			Loop 
		End If
		If IsNothing((rstBillseries)) = False Then
			If rstBillseries.State = ADODB.ObjectStateEnum.adStateOpen Then rstBillseries.Close()
			rstBillseries = Nothing
		End If
		
		' These first-picker lists hold the invoice types, the salesmen (parties with accounttype
		' 30), SUMMARY/DETAIL, and the report options passed in the call below.
		tcn = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
		tcn2 = "SELECT"
		Top1 = "3000"
		t1 = "1"
		
		tcn1 = "Select Party.Pname From Party Where Party.accounttype = (30) Order By Party.Pname"
		tno = "SALESMAN"
		tray = "3500"
		str = "1"
		
		typsum = "|SL|SUMMARY,DETAIL"
		prnsum = "HQtr"
		prname = "3500"
		Ws_Dt = "1"
		
		' With bill series, the option list has seven entries and COMPANY WISE is seventh; without
		' them it has four and COMPANY WISE is fourth.
		If nn > 0 Then
			Sk_ModCusparty.Sk_LoadCusparty(tcn, 1, tcn2, Top1, t1, 1, tccn, 0, "", "LOAD WISE BILL SELECTION", tcn1, 0, tno, tray, str, 1, tccn, typsum, 1, prnsum, prname, Ws_Dt, 2, tccn, "INCLUDE OPENING, HQtr  SUB-TOTAL,GROUP BY COLLECTED BY,GROUP BY BILL-SERIES,BILL-SERIES SUB-TOTAL,BILL-SERIES GRAND-TOTAL,COMPANY WISE", 1, "SELECT", "3500", "1", 1, tccn, "Salesman Wise Collection", 1, 1, 0, 1, 1, 0, 1, False, "Select Invoice Type / SalesMan / Summary", "", "", False)
		Else
			Sk_ModCusparty.Sk_LoadCusparty(tcn, 1, tcn2, Top1, t1, 1, tccn, 0, "", "LOAD WISE BILL SELECTION", tcn1, 0, tno, tray, str, 1, tccn, typsum, 1, prnsum, prname, Ws_Dt, 2, tccn, "INCLUDE OPENING,HEAD QTR SUB-TOTAL,GROUP BY COLLECTED BY,COMPANY WISE", 1, "SELECT", "3500", "1", 1, tccn, "Salesman Wise Collection", 1, 1, 0, 1, 1, 0, 1, False, "Select Invoice Type / SalesMan / Summary", "", "", False)
		End If
		
		' Rejecting the picker cancels the report.
		If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
			tccn.Close()
			Exit Function
		End If
		
		' A salesman grid holding only its header row means there are no salesmen, so nothing is
		' built.
		If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
			tccn.Close()
			Exit Function
		End If
		
		' rc2 comes from the two invoice-type rows: only the first ticked gives 1, only the second
		' gives 2, and both or neither give 3.
		If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
			If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
				rc2 = 3
			Else
				rc2 = 1
			End If
		Else
			If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
				rc2 = 2
			Else
				rc2 = 3
			End If
		End If
		
		' hno becomes a quoted list of column 2 values from ticked salesman rows, such as
		' 'S1','S2'. When no row is ticked (po stays 0), every row is used instead.
		For ii = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
			If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ii, 1) = 1 Then
				If hno = "" Then
					hno = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ii, 2) & "'"
				Else
					hno = hno & "," & "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ii, 2) & "'"
				End If
				opr = "YES"
				po = 1
			End If
		Next 
		
		' opr is "YES" on every path, whatever was ticked.
		opr = "YES"
		If po = 0 Then
			For ii = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
				If hno = "" Then
					hno = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ii, 2) & "'"
				Else
					hno = hno & "," & "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ii, 2) & "'"
				End If
			Next 
		End If
		
		hrep = ""
		
		' IvSpliting_Mode is 0 with neither row ticked, 1 for the first row and 2 for the second.
		' If both are ticked, 2 wins because that test runs last.
		If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
			IvSpliting_Mode = 1
		End If
		
		If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
			IvSpliting_Mode = 2
		End If
		
		' Option rows 1 to 3 mean the same in both option lists, and each gives a 1/0 flag.
		If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
			IvSpliting_RepMode = 1
		Else
			IvSpliting_RepMode = 0
		End If
		
		If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
			rs = 1
		Else
			rs = 0
		End If
		
		If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(3, 1) = 1 Then
			rc1 = 1
		Else
			rc1 = 0
		End If
		
		' Check1 is read before the picker can be reloaded with the party list.
		If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked = True Then
			rno = 1
		Else
			rno = 0
		End If
		
		' With bill series, rows 4 to 6 set the three bill-series flags, and row 7 opens the party
		' picker.
		If nn > 0 Then
			If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(4, 1) = 1 Then
				rcview = 1
			Else
				rcview = 0
			End If
			If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(5, 1) = 1 Then
				rnal = 1
			Else
				rnal = 0
			End If
			If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(6, 1) = 1 Then
				r4stk = 1
			Else
				r4stk = 0
			End If
			If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(7, 1) = 1 Then
				' Reloading the shared picker replaces its grids, so every pick from the first
				' pass must be read before this point.
				Sk_ModCusparty.SK_FrmCusparty.Close()
				
				tcn = "select party.pname, party.pcode from party where accounttype =2 order By Pname"
				tcn2 = "SELECT PARTY"
				Top1 = "3000"
				t1 = "1"
				
				tcn1 = "Select Party Wise Report"
				Sk_ModCusparty.Sk_LoadCusparty(tcn, 0, tcn2, Top1, t1, 1, tccn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Party Wise Report", "", "", False)
				
				If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
					tccn.Close()
					Exit Function
				End If
				
				hrep = ""
				jj = 0
				' hrep becomes an unquoted list of column 3 values from ticked parties, such as
				' P01,P07, or of every row when none is ticked.
				For ii = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
					If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ii, 1) = 1 Then
						If hrep = "" Then
							hrep = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ii, 3)
						Else
							hrep = hrep & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ii, 3)
						End If
						jj = 1
					End If
				Next 
				
				If jj = 0 Then
					For ii = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexgrid1.Rows - 1
						If hrep = "" Then
							hrep = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ii, 3)
						Else
							hrep = hrep & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ii, 3)
						End If
					Next 
				End If
				Sk_ModCusparty.SK_FrmCusparty.Close()
			End If
		Else
			' Without bill series, the bill-series flags are forced to 0 and row 4 alone decides
			' whether parties are picked.
			jj = 0
			rcview = 0
			rnal = 0
			If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(4, 1) = 1 Then
				tcn = "select party.pname, party.pcode from party where accounttype =2 order By Pname"
				tcn2 = "SELECT PARTY"
				Top1 = "3000"
				t1 = "1"
				
				tcn1 = "Select Party Wise Report"
				Sk_ModCusparty.Sk_LoadCusparty(tcn, 0, tcn2, Top1, t1, 1, tccn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Party Wise Report", "", "", False)
				
				If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
					tccn.Close()
					Exit Function
				End If
				
				For ii = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexgrid1.Rows - 1
					If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ii, 1) = 1 Then
						If hrep = "" Then
							hrep = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ii, 3)
						Else
							hrep = hrep & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ii, 3)
						End If
						jj = 1
					End If
				Next 
				
				If jj = 0 Then
					For ii = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
						If hrep = "" Then
							hrep = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ii, 3)
						Else
							hrep = hrep & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(ii, 3)
						End If
					Next 
				End If
			End If
		End If
		
		' This final close also covers the paths where no party picker was opened.
		Sk_ModCusparty.SK_FrmCusparty.Close()


		frm = Nothing

		' A new stack level is added, and slot 0 holds the report tag.
		DispStack = DispStack + 1
		' Slots 1 to 23 hold the builder's arguments in the same order as the call below.
		DispRecord(DispStack, 0) = "Product Wise Report For Sales Man|PMS|3"
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = CStr(cdt1)
		DispRecord(DispStack, 4) = CStr(cdt2)
		DispRecord(DispStack, 5) = dt1
		DispRecord(DispStack, 6) = hdg
		DispRecord(DispStack, 7) = CStr(rno)
		DispRecord(DispStack, 8) = CStr(IvSpliting_Mode)
		DispRecord(DispStack, 9) = CStr(rc2)
		DispRecord(DispStack, 10) = hno
		DispRecord(DispStack, 11) = CStr(IvSpliting_RepMode)
		DispRecord(DispStack, 12) = CStr(rs)
		DispRecord(DispStack, 13) = CStr(rc1)
		DispRecord(DispStack, 14) = CStr(rcview)
		DispRecord(DispStack, 15) = CStr(rnal)
		DispRecord(DispStack, 16) = CStr(r4stk)
		DispRecord(DispStack, 17) = ProcValues
		DispRecord(DispStack, 18) = ProcTypes
		DispRecord(DispStack, 19) = ProcItems
		DispRecord(DispStack, 20) = hrep
		DispRecord(DispStack, 21) = cnname
		DispRecord(DispStack, 22) = CStr(nn)
		DispRecord(DispStack, 23) = opr
		Sk_SalesmanwiseCollection_250310(myform, constring, cdt1, cdt2, dt1, hdg, rno, IvSpliting_Mode, rc2, hno, IvSpliting_RepMode, rs, rc1, rcview, rnal, r4stk, ProcValues, ProcTypes, ProcItems, hrep, cnname, nn, opr, LoginOperator)
		' retval11 is cleared before reuse, then returns the new stack depth under key "1" and the
		' record array under key "2".
		retval11.Clear()
		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)
		tccn.Close()
		Sk_SalesmanwiseCollection_250310_Main = retval11
	End Function
	
	Public Function Sk_SalesmanwiseCollection_250310_Heading(ByVal frm As Object, ByVal P_Rt2 As Object) As Object
		On Error Resume Next
		Dim clsobj As clsPmsErrorLog = New clsPmsErrorLog
		
		' The heading label keeps its font name and size and is only made bold.
		frm.Label3.Font = New System.Drawing.Font(frm.Label3.Font.name.ToString, frm.Label3.Font.size, System.Drawing.FontStyle.Bold)
		
		' Val turns P_Rt2 into a number: "1" selects the collected-by heading, while "0", an empty
		' value or non-numeric text selects the salesman heading.
		If Val(P_Rt2) > 0 Then
			' The heading dates are day-first with a two-digit year, for example 05/03/25, unlike
			' the month-first strings built in the main routine.
			frm.Label3.Text = "Collected-By Wise Collection [Detail / Summary] From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
			frm.Text = "|| SalesMan Collection [Detail Summary] ||"
		Else
			frm.Label3.Text = "SaleMan Wise Collection [Detail / Summary] From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
			frm.Text = "|| SalesMan Collection [Detail Summary] ||"
		End If
		
	End Function
End Class
