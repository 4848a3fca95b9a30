' Runs a report entry point. It opens an ADODB connection, settles the report date range and lets
' the user pick lrno values from stocktransfer. It then passes the range and the chosen values to
' MR_Lorryledger. The dates come from the arguments, but when UseReportDateUniv is False and a
' date is unset, the company table's yearfrom and yearto are used. A date dialog result of 5, a
' rejected picker or an empty list ends the function early. Otherwise the call is pushed onto
' DispStack/DispRecord, and both are returned through the shared retval11 collection.
Option Strict Off
Option Explicit On

Imports ADODB
Imports Microsoft
Imports System.Data.OleDb
Partial Public Class EvneVex
	
	''' <summary>
	''' Every early exit leaves the return value unassigned, so the caller gets Nothing. On Error
	''' Resume Next makes failing steps fall through to the next line instead of stopping the
	''' function.
	''' </summary>
	Public Function MR_Lorryledger_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
		On Error Resume Next
		Dim j1 As Object
		Dim ercount1 As New clsPmsErrorLog
		Dim LRSERIES As Date
		Dim StrSql As String
		Dim Str1 As String = ""
		Dim Str2 As String = ""
		Dim Str3 As String = ""
		Dim Str4 As String = ""
		Dim cdtt1 As String
		Dim CName As String
		Dim x As Integer
		Dim cdtt2 As String
		Dim CN As ADODB.Connection
		CN = New ADODB.Connection
		CN.Open(constring)
		
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		cdt1 = cddt1
		cdt2 = cddt2
		Dim ADRs As ADODB.Recordset
		If UseReportDateUniv = False Then
			' Get Yearfrom and Yearto from Company table
			ADRs = New ADODB.Recordset
			StrSql = "SELECT yearfrom, yearto,prefix From company"
			ADRs.Open(StrSql, CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
			' A midnight value, the Date default, counts as unset. If either date is unset, the
			' company's year bounds replace both dates.
			If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
				' here isdate function is is used to Check whether cdt1 & cddt2 contains date values if it
				' contains Valid Date Value it Returns True Otherwise it Returns False
				cdt1 = ADRs.Fields("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = ADRs.Fields("yearto").Value
				cdt1.AddDays(1)
				LRSERIES = ADRs.Fields("yearfrom").Value
				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			ADRs.Close()
			' A dialog result of 5 aborts the report: the connection is closed and nothing is
			' returned.
			If Sk_CallDateDialog(constring, 0) = 5 Then
				CN.Close()
				Exit Function
			End If
		Else
			If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
				' here isdate function is is used to Check whether cdt1 & cddt2 contains date values if it
				' contains Valid Date Value it Returns True Otherwise it Returns False
				If Sk_CallDateDialog(constring, 0) = 5 Then
					CN.Close()
					Exit Function
				End If
			End If
		End If
		
		' The MM/dd/yyyy strings are passed on alongside the Date values themselves.
		cdtt1 = Format(cdt1, "MM/dd/yyyy")
		cdtt2 = Format(cdt2, "MM/dd/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2
		
		' Null or empty lrno values are listed as 'BLANK' so they can still be chosen.
		Str1 = "select distinct IIF(ISNULL(lrno) OR lrno='','BLANK',lrno) from stocktransfer "
		Str2 = "Select"
		Str3 = "2500"
		Str4 = "1"
		Sk_LoadCusparty(Str1, 0, Str2, Str3, Str4, 1, CN, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			CN.Close()
			Exit Function
		End If
		' One row means only the header row is present, so there is no data to choose from.
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
			MsgBox("No Record Found!")
			CN.Close()
			Exit Function
		ElseIf SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
			CN.Close()
			Exit Function
		Else
			x = 0
			For j1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				' Column 1 holds the tick flag and column 2 the value. Single quotes are doubled
				' for SQL, so A'B becomes 'A''B' in the list.
				If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j1, 1) = 1 Then
					If CName = "" Then
						CName = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j1, 2), "'", "''") & "'"
					Else
						CName = CName & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j1, 2), "'", "''") & "'"
					End If
					x = 1
				End If
			Next
			' If no row is ticked, every listed value is used.
			If x = 0 Then
				For j1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
					If CName = "" Then
						CName = "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j1, 2), "'", "''") & "'"
					Else
						CName = CName & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j1, 2), "'", "''") & "'"
					End If
				Next
			End If
			SK_FrmCusparty.Close()
			CN.Close()

			' Each push stores enough to rerun the report: the label, form, connection string,
			' formatted dates, raw dates and the selection list.
			DispStack = DispStack + 1
			DispRecord(DispStack, 0) = "OTHER REPORT>ADDITIONAL REPORT>LC Number Report |PMS|" & 5
			DispRecord(DispStack, 1) = myform
			DispRecord(DispStack, 2) = constring
			DispRecord(DispStack, 3) = CStr(cdtt1)
			DispRecord(DispStack, 4) = CStr(cdtt2)
			DispRecord(DispStack, 5) = CStr(cdt1)
			DispRecord(DispStack, 6) = CStr(cdt2)
			DispRecord(DispStack, 7) = CName
			'call main code 
			MR_Lorryledger(myform, constring, CStr(cdtt1), CStr(cdtt2), cdt1, cdt2, CName, LoginOperator, RptMenuPath, RptLegend, letterformat)

			' retval11 is cleared first so it holds only the keys "1" and "2" from this call.
			retval11.Clear()
			retval11.Add("1", DispStack)
			retval11.Add("2", DispRecord)
			MR_Lorryledger_Main = retval11
		End If
	End Function
End Class
