' Runs the setup for a headquarters outstandings report. It opens a connection and settles the
' date range, using the company year bounds or a date dialog. It then shows a selection form
' listing districts together with a SUMMARY/DETAIL choice, and reads the user's picks from that
' form's two grids before closing it. The chosen parameters go into the next DispRecord slot, and
' SK_HeadQtrOutstandings_NOV2009 is called with them. The routine hands back the class-level
' retval11 holding the new stack position and the record array, or Nothing if the user cancels.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Collections.Specialized

Partial Public Class EvneVex
	
	Public Function SK_HeadQtrOutstandings_NOV2009_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
		On Error Resume Next
		Dim erec As New clsPmsErrorLog
		Dim cnn As ADODB.Connection
		Dim rs As ADODB.Recordset
		Dim qry, condstr, bookdetails As String
		Dim opendate As Date
		Dim cndate As String
		Dim cndt1, cndt2 As Date
		Dim sumcol, cond, qtitle, opqry, titlestring, colname, colwidth, condlist, flags, selqry, oplist, flgs As String
		Dim selectrepttype As String
		Dim invtype As String
		Dim districtnames As String
		Dim i, j, k, l As Integer
		Dim cnnt, flag, p, q, banknameflag, show As Integer
		Dim cnt As Integer
		Dim selectedoptionvalue As Integer
		Dim selectedoptionBooks As Integer

		Dim cnt1, selcnt As Integer
		Dim seltypes() As String
		Dim selcheckno As String
		Dim bktset As String

		Dim seltypesTo() As String
		Dim selcheckno1 As String
		Dim bktsetTo As String
		Dim bktset1 As String
		Dim districtname As String
		Dim prefix, dt As String
		cnn = New ADODB.Connection
		cnn.Open(constring)
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		myform.label3.text = ""
		myform.text = ""
		Dim bookname As String = ""
		cdt1 = cddt1
		cdt2 = cddt2
		Dim total, totalto, cnnt1, typecnt As Integer
		Dim chekref1, chekref2 As String
		' When UseReportDateUniv is False, the company table supplies fallback dates and the date
		' dialog always runs; otherwise the dialog runs only if a date is unset.
		If UseReportDateUniv = False Then
			rs = New ADODB.Recordset
			qry = "SELECT yearfrom, yearto,prefix From company"
			rs.Open(qry, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
			' CDate("12:00:00 AM") equals the default Date value, so an unset cddt1 or cddt2 falls
			' back to the company's yearfrom and yearto.
			If Not IsDate(cdt1) = True Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) = True Or cdt2 = CDate("12:00:00 AM") Then
				cdt1 = rs.Fields("yearfrom").Value
				cdt1.AddDays(-1)
				cdt2 = rs.Fields("yearto").Value
				cdt1.AddDays(1)

				opendate = rs.Fields("yearfrom").Value

				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			rs.Close()

			' A dialog result of 5 jumps to getout, which closes the connection and returns
			' Nothing.
			If Sk_CallDateDialog(constring, 0) = 5 Then
				GoTo getout
			End If
		Else
			If Not IsDate(cdt1) = True Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) = True Or cdt2 = CDate("12:00:00 AM") Then
				If Sk_CallDateDialog(constring, 0) = 5 Then
					GoTo getout
				End If
			End If
		End If
		' Both ends become MM/dd/yyyy strings, so 1 April 2009 gives "04/01/2009".
		cndate = Format(cdt1, "MM/dd/yyyy")
		bookdetails = Format(cdt2, "MM/dd/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2
		banknameflag = 0
		selectedoptionBooks = 1

		' These option strings feed the second grid of the form, where row 1 is SUMMARY and row 2
		' is DETAIL.
		selectrepttype = "|SL|SUMMARY,DETAIL "
		sumcol = "3000"
		oplist = "0"
		titlestring = "Select Type"


		condlist = "Select districtname,DISTRICTNO From district Order By districtname"
		colname = "HQtr NAME, HQtr No"
		colwidth = "5000,1500"
		flags = "0,1"
		qtitle = "Select Invoice Type HQtr Wise Report"
		Sk_LoadCusparty(condlist, 0, colname, colwidth, flags, 1, cnn, 0, "", "", selectrepttype, 1, titlestring, sumcol, oplist, 2, cnn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, qtitle, "", "", False)
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			GoTo getout
		End If
		selcnt = 0
		' A single row is only the header, meaning there are no districts to choose, so the report
		' is abandoned.
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then GoTo getout
		' A 1 in column 1 marks a checked row, and its column 3 text is appended with commas, so
		' checked values "12" and "30" give "12,30".
		For cnnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
			If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnnt, 1) = 1 Then
				If bookname = "" Then
					bookname = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnnt, 3)
				Else
					bookname = bookname & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnnt, 3)
				End If
				typecnt = typecnt + 1
				selcnt = selcnt + 1
			End If
		Next cnnt
		' With nothing checked, every listed row is taken.
		If selcnt = 0 Then
			For cnnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If bookname = "" Then
					bookname = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnnt, 3)
				Else
					bookname = bookname & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(cnnt, 3)
				End If
				typecnt = typecnt + 1
			Next cnnt
		End If
		' If neither option row is checked, selectedoptionvalue stays 0.
		If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
			selectedoptionvalue = 1
		Else
			If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
				selectedoptionvalue = 2
			End If
		End If

		' The form is closed only after both grids have been read.
		SK_FrmCusparty.Close()
		' DispStack is passed ByVal, so the caller sees the new count only through retval11.
		' DispRecord is an array, so the caller does see the writes to it.
		DispStack = DispStack + 1
		DispRecord(DispStack, 0) = "HQtr Outstandings SuMMary|PMS|" & CStr(5)
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = cndate
		DispRecord(DispStack, 4) = bookdetails
		DispRecord(DispStack, 5) = CStr(cdt1)
		DispRecord(DispStack, 6) = CStr(cdt2)
		DispRecord(DispStack, 7) = bookname
		DispRecord(DispStack, 8) = CStr(selectedoptionvalue)
		Call SK_HeadQtrOutstandings_NOV2009(myform, constring, cndate, bookdetails, cdt1, cdt2, bookname, selectedoptionvalue, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
		retval11.Clear()
		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)
		cnn.Close()
		Return retval11
getout:
		cnn.Close()
	End Function
	
End Class
