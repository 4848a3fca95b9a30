' Gathers a date range and a district or MSR selection from the user, runs the commitment report
' for them, and records the run on a display stack. The class-level dates cdt1 and cdt2 are
' settled first, from the company year or a date dialog. Two passes of the party picker then
' follow: the first picks district or MSR mode, and the second lists names from the matching
' query. Checked rows become a comma list of numbers. The parameters are then pushed as a new
' DispRecord entry before K_Disp_ReportCommTT30 runs. The stack count and record array return
' through the shared retval11 collection.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex
	Public Function K_Disp_ReportCommTT30_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		' Any failing step is skipped rather than raised, so later checks on dates and grid rows
		' decide whether the function exits.
		On Error Resume Next
		Dim chk As New clsPmsErrorLog
		Dim cn As New Connection
		cn.Open(constring)
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		
		myform.label3.text = ""
		myform.text = ""
		Dim msg As String
		Dim distname As Boolean
		Dim msrname As Boolean
		distname = False
		msrname = False
		cdt1 = cddt1
		cdt2 = cddt2
		Dim dfrom As String
		Dim dto As String
		
		Dim HqtrNo As String
		Dim SqlQuery As String
		Dim Header As String
		Dim CusPartyTitle As String
		Dim GridTitleCaptionStr As String
		Dim CusPartyMsg As String
		Dim GridWidthStr As String
		Dim CusPartyHqtr As String
		Dim CusPartyMsr As String
		Dim Count As Integer
		Dim Rs1 As Recordset
		If UseReportDateUniv = False Then
			Rs1 = New Recordset
			msg = "SELECT yearfrom, yearto,prefix From company"
			Rs1.Open(msg, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
			' An unset Date compares equal to midnight, so either check sends the code to the
			' company financial year.
			If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
				cdt1 = CDate(Rs1.Fields("yearfrom").Value)
				cdt1.AddDays((-1))
				cdt2 = CDate(Rs1.Fields("yearto").Value)
				cdt1.AddDays(1)
				Dim yrfrm As Date
				
				yrfrm = CDate(Rs1.Fields("yearfrom").Value)
				cdt1.AddDays((-1))
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			Rs1.Close()
			' The date dialog is still shown after the year defaults are loaded; a return of 5
			' ends the run with the connection closed.
			If Sk_CallDateDialog(constring, 0) = 5 Then
				cn.Close()
				Exit Function
			End If
		Else
			If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
				If Sk_CallDateDialog(constring, 0) = 5 Then
					cn.Close()
					Exit Function
				End If
			End If
		End If
		' These month-first strings are stored on the stack and passed to the report alongside the
		' Date values.
		dfrom = Format(cdt1, "MM/dd/yyyy")
		dto = Format(cdt2, "MM/dd/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2
		If Not IsDate(cdt1) Then
			cn.Close()
			Exit Function
		End If
		If Not IsDate(cdt2) Then
			cn.Close()
			Exit Function
		End If
		' The leading "|SL|" text supplies the picker's two rows, so row 1 is District Wise and
		' row 2 is MSR Wise.
		msg = "|SL|District Wise, MSR Wise "
		CusPartyHqtr = "1"
		CusPartyMsr = "3000"
		GridTitleCaptionStr = "SELECT TYPE"
		CusPartyTitle = "Select HQtr OR MSR Wise Report"
		Sk_LoadCusparty(msg, 1, GridTitleCaptionStr, CusPartyMsr, CusPartyHqtr, 2, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, CusPartyTitle, "", "", False)
		Dim HqtrCtrlBreak As Object
		Dim HqtrCounter As Integer
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			cn.Close()
		Else
			If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
				cn.Close()
				Exit Function
			End If
			' Column 1 holds the check flag. If neither row is checked, SqlQuery stays empty and
			' both mode flags stay False.
			If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
				SqlQuery = "select distinct(district.districtname),district.districtno from district order by district.districtname"
				distname = True
				Header = "HQtr NAME, NO."
			ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then 
				SqlQuery = "select distinct(msr.msrname),msr.msrno from msr order by msr.msrname"
				Header = "MSR NAME, NO."
				msrname = True
			End If
			CusPartyMsg = SqlQuery
			GridWidthStr = "3000,1000"
			CusPartyTitle = "Select HQtr / MSR Wise Report"
			Sk_LoadCusparty(CusPartyMsg, 0, Header, GridWidthStr, CusPartyHqtr, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, CusPartyTitle, "", "", False)
			If SK_FrmCusparty.cbCheckReject.Checked = True Then
				cn.Close()
				Exit Function
			End If
			If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
				cn.Close()
				Exit Function
			End If
			HqtrCounter = 0
			' A single row here is only the header, so there is nothing to report.
			If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
				cn.Close()
				Exit Function
			End If
			
			' Column 3 holds each row's number. For example, if rows 1 and 3 are checked with
			' numbers 12 and 40, HqtrNo becomes "12,40" and both counters reach 2.
			For HqtrCtrlBreak = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(HqtrCtrlBreak, 1) = 1 Then
					If HqtrNo = "" Then
						HqtrNo = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(HqtrCtrlBreak, 3)
					Else
						HqtrNo = HqtrNo & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(HqtrCtrlBreak, 3)
					End If
					Count = Count + 1
					HqtrCounter = HqtrCounter + 1
				End If
			Next 
			' When nothing is checked, every listed row is taken, so the report covers all
			' districts or MSRs.
			If HqtrCounter = 0 Then
				For HqtrCtrlBreak = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
					If HqtrNo = "" Then
						HqtrNo = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(HqtrCtrlBreak, 3)
					Else
						HqtrNo = HqtrNo & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(HqtrCtrlBreak, 3)
					End If
					Count = Count + 1
				Next 
			End If
			SK_FrmCusparty.Close()
			' Slot 0 holds the title with its "|PMS|5" suffix. Slots 1 to 10 hold what is needed
			' to run the same report again.
			DispStack = DispStack + 1
			
			DispRecord(DispStack, 0) = "Bill Wise Outstanding Committment Report|PMS|" & 5
			DispRecord(DispStack, 1) = myform
			DispRecord(DispStack, 2) = constring
			DispRecord(DispStack, 3) = dfrom
			DispRecord(DispStack, 4) = dto
			DispRecord(DispStack, 5) = CStr(cdt1)
			DispRecord(DispStack, 6) = CStr(cdt2)
			DispRecord(DispStack, 7) = SqlQuery
			DispRecord(DispStack, 8) = HqtrNo
			DispRecord(DispStack, 9) = CStr(distname)
			DispRecord(DispStack, 10) = CStr(msrname)
			
			
			K_Disp_ReportCommTT30(myform, constring, dfrom, dto, cdt1, cdt2, SqlQuery, HqtrNo, distname, msrname, LoginOperator, RptMenuPath, RptLegend)
			' retval11 is cleared so that only this run's keys "1" and "2" are returned.
			retval11.Clear()
			retval11.Add("1", DispStack)
			retval11.Add("2", DispRecord)
			cn.Close()
			Return retval11
		End If
	End Function
End Class
