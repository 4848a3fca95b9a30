' Prepares and launches a scheme verifying report for a form. It settles a reporting date range,
' either from the dates passed in or from the company table's year bounds, and then runs a date
' dialog that can cancel the report. The chosen range is pushed onto a caller-supplied display
' stack. The report itself is delegated to RG_SchemeVerifyingsub, and the updated stack depth and
' records are returned in retval11.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex
	
	
	Function RG_SchemeVerifying(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String) As Object
		' Any failing statement, such as an unopenable connection or an empty company table, is
		' skipped and execution continues at the next line.
		On Error Resume Next
		
		Dim clserror As New clsPmsErrorLog
		Dim jetdb As New ADODB.Connection
		Dim rs As ADODB.Recordset
		Dim sqlstring As String
		jetdb.Open(constring)
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		myform.Label3.Text = ""
		myform.text = ""
		'FORCE THE USER TO PUT IN THE REPORT DATE
		cdt1 = cddt1
		cdt2 = cddt2
		' When the universal report date is off, the company year bounds replace either bound that
		' is invalid or midnight-only.
		If UseReportDateUniv = False Then
			'CHECK THE COMPANY DATE FIRST.
			rs = New ADODB.Recordset
			sqlstring = "SELECT yearfrom, yearto,prefix From company"
			rs.Open(sqlstring, jetdb, ADODB.CursorTypeEnum.adOpenStatic)
			Dim D_cFullStartDate As Date
			If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
				'get yearfrom and yearto from COMPANY table
				cdt1 = CDate(rs.Fields("yearfrom").Value)
				cdt1.AddDays(-1)
				cdt2 = CDate(rs.Fields("yearto").Value)
				cdt1.AddDays(1)
				D_cFullStartDate = CDate(rs.Fields("yearfrom").Value)
				cdt1.AddDays(-1)
			Else
				cdt1 = cddt1
				cdt2 = cddt2
			End If
			rs.Close()
			' A dialog result of 5 cancels the report, so the function returns Nothing.
			If Sk_CallDateDialog(constring, 0) = 5 Then
				jetdb.Close()
				Exit Function
			End If
		Else
			If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
				If Sk_CallDateDialog(constring, 0) = 5 Then
					jetdb.Close()
					Exit Function
				End If
			End If
		End If
		
		Dim D1 As String
		Dim D2 As String
		D1 = Format(cdt1, "MM/dd/yyyy")
		'Access date should be in American format
		D2 = Format(cdt2, "MM/dd/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2
		
		'close the dateform
		Sk_FrmCusparty.Close()
		jetdb.Close()
		' DispStack is passed ByVal, so the caller sees the new depth only through key "1" of the
		' returned collection.
		DispStack = DispStack + 1
		DispRecord(DispStack, 0) = "Scheme verifying Report" & "|" & "PMS" & "|" & CStr(5)
		DispRecord(DispStack, 1) = myform
		DispRecord(DispStack, 2) = constring
		DispRecord(DispStack, 3) = D1
		DispRecord(DispStack, 4) = D2
		DispRecord(DispStack, 5) = CStr(cdt1)
		DispRecord(DispStack, 6) = CStr(cdt2)
		
		' Receives both the month-first strings and the Date values of the same range.
		RG_SchemeVerifyingsub(myform, constring, D1, D2, cdt1, cdt2, LoginOperator)
		retval11.Clear()
		retval11.Add("1", DispStack)
		retval11.Add("2", DispRecord)
		RG_SchemeVerifying = retval11
	End Function
End Class
