' Fills a form's grid with parties whose birth date or important date falls on the given days and
' months, optionally grouped by account group with group totals. The main routine first converts
' the day, month and group lists into SQL literals through ToSqlInList and builds a nested query.
' It then opens a static recordset and appends one grid row per party. When grouping, it inserts a
' header row each time the group name changes and a total row when a group ends, then adds a grand
' total, hides one date column depending on the report kind, sets the captions and writes a user
' log entry. A progress dialog opened on the first record is polled on each later one so the user
' can cancel.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class EvneVex
	
	
	''' <summary>
	''' Filtering comes only from dayy, Monthlist, groupName and ReportFor; cdt1 and cdt2 appear
	''' only in the displayed titles.
	''' </summary>
	Public Sub As_PartyBirthDateAndImportantDateReport_040611(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal xDate As Date, ByVal Monthlist As String, ByVal ToDate As Date, ByVal groupBy As Boolean, ByVal groupName As String, ByVal rptType As Integer, ByVal ReportFor As String, ByVal dayy As String, ByVal loginoperator As String) '07-06-2011
		
		' Open connection
		On Error Resume Next
		Dim g As New clsPmsErrorLog
		Dim mycon As ADODB.Connection
		mycon = New ADODB.Connection
		mycon.Open(constring)
		
		Dim Sr As Integer
		Dim orderbystr As String
		Dim oldname As String
		Dim Text As String
		Dim MyID As Integer
		Dim Ju As Long
		Dim TitleName As String
		Dim SqlWhrStr As String
		Dim gName As String
		Dim rs As New ADODB.Recordset
		Dim sql As String
		Dim SqlStr As String
		Dim tmpsql As String
		Dim MyInc As Integer
		Dim DiffYear As Long
		Dim CntPro As Double
		Dim MyOld1 As Double
		
		' Rows start as the header plus one blank row, or two blank rows when grouping; every
		' later write targets Rows - 1, the row just appended.
		myform.MSHFlexGrid1.Rows = IIf(groupBy, 3, 2)
		myform.MSHFlexGrid1.set_Cols(14)
		myform.MSHFlexGrid1.set_TextMatrix(0, 0, "BIRTH DATE")
		myform.MSHFlexGrid1.set_ColAlignment(0, 1)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
		myform.MSHFlexGrid1.set_ColWidth(0, 1300)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 1, "IMP DATE")
		myform.MSHFlexGrid1.set_ColAlignment(1, 1)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
		myform.MSHFlexGrid1.set_ColWidth(1, 1300)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 2, "AGE")
		' Column 2 (age) uses alignment 7 (right), while the text columns use 1 (left).
		myform.MSHFlexGrid1.set_ColAlignment(2, 7)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 7)
		myform.MSHFlexGrid1.set_ColWidth(2, 700)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 3, "NAME")
		myform.MSHFlexGrid1.set_ColAlignment(3, 1)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
		myform.MSHFlexGrid1.set_ColWidth(3, 3000)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 4, "ADDRESS")
		myform.MSHFlexGrid1.set_ColAlignment(4, 1)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
		myform.MSHFlexGrid1.set_ColWidth(4, 2000)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 5, "PHONE")
		myform.MSHFlexGrid1.set_ColAlignment(5, 1)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 1)
		myform.MSHFlexGrid1.set_ColWidth(5, 1500)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 6, "CONTACT PERSON")
		myform.MSHFlexGrid1.set_ColAlignment(6, 1)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 1)
		myform.MSHFlexGrid1.set_ColWidth(6, 2000)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 7, "PINCODE")
		myform.MSHFlexGrid1.set_ColAlignment(7, 1)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 1)
		myform.MSHFlexGrid1.set_ColWidth(7, 1300)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 8, "CITY")
		myform.MSHFlexGrid1.set_ColAlignment(8, 1)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 1)
		myform.MSHFlexGrid1.set_ColWidth(8, 1300)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 9, "STATE")
		myform.MSHFlexGrid1.set_ColAlignment(9, 1)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 1)
		myform.MSHFlexGrid1.set_ColWidth(9, 1300)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 10, "EMAIL")
		myform.MSHFlexGrid1.set_ColAlignment(10, 1)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 1)
		myform.MSHFlexGrid1.set_ColWidth(10, 2000)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 11, "STATUS")
		myform.MSHFlexGrid1.set_ColAlignment(11, 1)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 1)
		myform.MSHFlexGrid1.set_ColWidth(11, 1600)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 12, "DOB")
		myform.MSHFlexGrid1.set_ColAlignment(12, 1)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(12, 1)
		myform.MSHFlexGrid1.set_ColWidth(12, 1300)
		
		myform.MSHFlexGrid1.set_TextMatrix(0, 13, "IMPDATE")
		myform.MSHFlexGrid1.set_ColAlignment(13, 1)
		myform.MSHFlexGrid1.set_ColAlignmentfixed(13, 1)
		myform.MSHFlexGrid1.set_ColWidth(13, 1300)
		
		' The sort keys are the dd/mm text columns, so ordering is by day first, then month:
		' "05/12" sorts before "06/01". Any ReportFor other than "I" sorts by birth date.
		If ReportFor = "B" Then
			orderbystr = " xdob,pname"
		Else
			If ReportFor = "I" Then
				orderbystr = " ximpdate, pname"
			Else
				orderbystr = " xdob,pname"
			End If
		End If
		
		SqlStr = ""
		tmpsql = " order by " & orderbystr
		' Putting groupname first keeps each group's rows contiguous, which the header and total
		' logic in the loop depends on.
		If groupBy = True Then
			tmpsql = " order by groupname, " & orderbystr
		End If
		
		
		' Each comma list becomes SQL literals before concatenation; for example "1, 2,x" becomes
		' 1,2,'x'.
		dayy = ToSqlInList(dayy)
		Monthlist = ToSqlInList(Monthlist)
		groupName = ToSqlInList(groupName)
		
		' AND binds tighter than OR, so the day and month must come from the same date. A dob of 5
		' March with an impdate of 10 June does not match day 5 and month 6.
		SqlWhrStr = " where (day(partydetail.dob) in (" & dayy & ") and month(partydetail.dob) in (" & Monthlist & ") or day(partydetail.impdate) in (" & dayy & ") and month (partydetail.impdate) in (" & Monthlist & ")) "
		If ReportFor = "B" Then
			SqlWhrStr = " where (day(partydetail.dob) in (" & dayy & ") and month(partydetail.dob) in (" & Monthlist & "))"
		Else
			If ReportFor = "I" Then
				SqlWhrStr = " where (day(partydetail.impdate) in (" & dayy & ") and month (partydetail.impdate) in (" & Monthlist & ")) "
			End If
		End If
		
		CntPro = 0
		MyOld1 = 0
		
		' The inner joins leave out parties without a PartyDetail row or a matching groupaccount.
		' The groupName list is compared with accounttype codes (groupaccno), not with group
		' names.
		SqlStr = "SELECT groupaccount.groupname, party.pcode, party.pname, party.address1, " & " party.address2, party.city, party.state, party.email, party.status, party.phone1, " & " party.phone2, party.phone3, party.pincode, PartyDetail.dob, PartyDetail.impdate,party.contactperson, format(partydetail.dob,'dd/mm') as xDob,format(partydetail.impdate,'dd/mm') as xImpDate " & " FROM (party INNER JOIN PartyDetail ON party.pcode = PartyDetail.pcode) " & " INNER JOIN groupaccount ON party.accounttype = groupaccount.groupaccno" & SqlWhrStr & " and party.accounttype in (" & groupName & ")"
		
		' The outer select lets ORDER BY use the xdob and ximpdate aliases computed in the inner
		' query.
		sql = "SELECT groupname, pcode, pname, address1, " & " address2, city, [state], [email], [status], phone1, " & " phone2, phone3, pincode, dob, impdate,contactperson,xdob,ximpdate FROM (" & SqlStr & ") " & tmpsql
		
		rs = Nothing
		rs = New ADODB.Recordset
		' Clearing Err first means the message box shows only an error raised by this open.
		Err.Clear()
		' A static cursor makes RecordCount and AbsolutePosition usable in the loop below.
		rs.Open(sql, mycon, ADODB.CursorTypeEnum.adOpenStatic)
		If rs.State <> ADODB.ObjectStateEnum.adStateOpen Then
			VB.MsgBox(Err.Description)
			mycon.Close()
			Exit Sub
		End If
		
		If rs.RecordCount > 0 Then
			Do While Not rs.EOF
				' AbsolutePosition is 1 on the first record, so the progress dialog is created
				' once there and MyID keeps its handle. Later records poll it, and a true result
				' closes the recordset and connection without showing the form.
				MyInc = rs.AbsolutePosition
				Ju = MyInc
				TitleName = "Party Birth Date && Important Date Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
				If Val(Ju) = 1 Then
					MyID = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", TitleName)
				Else
					If SK_ModGlobal.pmsProcessStatus(MyID, "") = True Then
						rs.Close()
						mycon.Close()
						Exit Sub
					End If
				End If
				Text = "Gathering Information....."
				
				If groupBy = True Then
					' Null group names display as "BLANK". Because oldname starts empty, the first
					' record always gets a yellow bold header in the name column.
					If oldname = "" Or oldname <> IIf(IsDBNull(rs.Fields("groupname").Value), "BLANK", rs.Fields("groupname").Value) Then
						myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
						myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 3, IIf(IsDBNull(rs.Fields("groupname").Value), "BLANK", rs.Fields("groupname").Value))
						myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
						myform.MSHFlexGrid1.Col = 3
						myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
						myform.MSHFlexGrid1.CellFontBold = True
						oldname = IIf(IsDBNull(rs.Fields("groupname").Value), "BLANK", rs.Fields("groupname").Value)
						CntPro = 0
					End If
				End If
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 0, IIf(IsDBNull(rs.Fields("xdob").Value), "", rs.Fields("xdob").Value))
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 1, IIf(IsDBNull(rs.Fields("ximpdate").Value), "", rs.Fields("ximpdate").Value))
				
				If Not IsDBNull(rs.Fields("dob").Value) Then
					' DateDiff "yyyy" counts calendar-year boundaries rather than completed years:
					' a dob of 31/12/1990 gives 34 at any time in 2024. A result of zero or less
					' leaves the age cell blank.
					DiffYear = DateDiff("yyyy", Format(rs.Fields("dob").Value, "dd/MM/yyyy"), Format(VB.Now, "dd/MM/yyyy"))
					If DiffYear > 0 Then
						myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 2, CStr(DiffYear))
					End If
				End If
				' The party name is written without a null check, unlike the other fields.
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 3, rs.Fields("pname").Value)
				' The two address lines are joined with a space and trimmed, so a missing line
				' leaves no stray space.
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 4, Trim(IIf(IsDBNull(rs.Fields("address1").Value), "", rs.Fields("address1").Value) & " " & IIf(IsDBNull(rs.Fields("address2").Value), "", rs.Fields("address2").Value)))
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 5, IIf(IsDBNull(rs.Fields("phone1").Value), "", rs.Fields("phone1").Value))
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 6, IIf(IsDBNull(rs.Fields("contactperson").Value), "", rs.Fields("contactperson").Value))
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 7, IIf(IsDBNull(rs.Fields("pincode").Value), "", rs.Fields("pincode").Value))
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 8, IIf(IsDBNull(rs.Fields("city").Value), "", rs.Fields("city").Value))
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 9, IIf(IsDBNull(rs.Fields("state").Value), "", rs.Fields("state").Value))
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 10, IIf(IsDBNull(rs.Fields("email").Value), "", rs.Fields("email").Value))
				
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 11, IIf(IsDBNull(rs.Fields("status").Value), "", rs.Fields("status").Value))
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 12, IIf(IsDBNull(rs.Fields("dob").Value), "", Format(rs.Fields("dob").Value, "dd/MM/yy")))
				myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 13, IIf(IsDBNull(rs.Fields("impdate").Value), "", Format(rs.Fields("impdate").Value, "dd/MM/yy")))
				
				' Sr counts every data row for the grand total; CntPro counts the rows of the
				' current group only.
				Sr = Sr + 1
				CntPro = CntPro + 1
				' After MoveNext, the next record's group is read to decide whether the current
				' group has just ended. At EOF gName is empty, so a non-empty last group is
				' closed.
				rs.MoveNext()
				If groupBy Then
					gName = ""
					If rs.EOF Then
						gName = ""
					Else
						gName = CStr(IIf(IsDBNull(rs.Fields("groupname").Value), "BLANK", rs.Fields("groupname").Value))
					End If
					If oldname <> gName Then
						' A total row appears only for groups of two or more parties: a group of
						' three gets "GROUP TOTAL : 3", and a single-party group gets none.
						If CntPro > 1 Then
							myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
							myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 1, 3, "GROUP TOTAL : " & CntPro)
							myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
							myform.MSHFlexGrid1.Col = 3
							myform.MSHFlexGrid1.CellFontBold = True
							myform.MSHFlexGrid1.CellFontItalic = True
						End If
						CntPro = 0
					End If
				End If
			Loop 
		End If
		' Three rows are appended and the grand total goes in the middle one, leaving a blank row
		' on either side. A single result gets no grand total.
		If Sr > 1 Then
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 3
			myform.MSHFlexGrid1.set_TextMatrix(myform.MSHFlexGrid1.Rows - 2, 3, "G TOTAL : " & CStr(Sr))
			myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 2
			myform.MSHFlexGrid1.Col = 3
			myform.MSHFlexGrid1.CellFontBold = True
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		End If
		
		' Only the first row stays fixed as the header; the group header rows scroll with the
		' data.
		myform.MSHFlexGrid1.FixedCols = 0
		myform.MSHFlexGrid1.FixedRows = 1
		
		' When grouping, the cursor is put on the name column (3), where the header and total
		' texts are written; otherwise it goes to the first column.
		If groupBy Then
			myform.MSHFlexGrid1.Col = 3
			If myform.MSHFlexGrid1.Rows = 1 Then
				myform.MSHFlexGrid1.Row = 1
			Else
				myform.MSHFlexGrid1.Row = 1
			End If
		Else
			myform.MSHFlexGrid1.Col = 0
			myform.MSHFlexGrid1.Row = 1
		End If
		
		Dim TitleName2 As String
		Dim Title As String
		TitleName2 = ""
		
		' A zero column width hides a column: "B" hides IMP DATE, "I" hides BIRTH DATE, and any
		' other value shows both.
		If ReportFor = "B" Then
			Title = "Party Birth Date Wise Report"
			myform.MSHFlexGrid1.set_ColWidth(1, 0)
			TitleName2 = "Party Birth Date Report"
		Else
			If ReportFor = "I" Then
				Title = "Party Important Date Wise Report"
				TitleName2 = "Party Important Date Report"
				myform.MSHFlexGrid1.set_ColWidth(0, 0)
			Else
				Title = "Party Birth Date && Important Date Wise Report"
				TitleName2 = "Party Birth Date And Important Date Report"
			End If
		End If
		
		Dim Forvalue As String
		Forvalue = ""
		If rptType = 1 Then
			Forvalue = " For 7 Days From " & Format(cdt1, "dd/MM")
		Else
			If rptType = 2 Then
				Forvalue = " For 15 Days From " & Format(cdt1, "dd/MM")
			Else
				If rptType = 3 Then
					Forvalue = " For 30 Days From " & Format(cdt1, "dd/MM")
				End If
			End If
		End If
		
		' The label is made bold while keeping its current font name and size.
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
		myform.Label3.Text = Title & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
		myform.Text = "Cap & upa Report"
		myform.Text = TitleName2
		myform.Show()
		' The log entry takes the window caption and at most the first 200 characters of the
		' label. The progress dialog is closed only after the form is shown.
		WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, loginoperator) ' Entry for User Log
		pmsCloseProcess(MyID)
		mycon.Close()
		
		rs = Nothing
		GC.Collect()
	End Sub
	
	''' <summary>
	''' Turns a comma-separated string into a SQL IN list. Items are trimmed and empty ones dropped.
	''' Integers are emitted in canonical form, so "007" becomes 7. Any other item loses one pair of
	''' enclosing single or double quotes, with doubled quotes unescaped, and is re-wrapped in
	''' single quotes with inner single quotes doubled. Both 'O''Neil' and O'Neil become 'O''Neil',
	''' and "ab" becomes 'ab'.
	''' </summary>
	Private Function ToSqlInList(ByVal values As String) As String
		Dim items As New System.Collections.Generic.List(Of String)
		Dim n As Long
		Dim item As String
		For Each part As String In Split(values, ",")
			item = Trim(part)
			If item = "" Then Continue For
			' Only text that parses as a 64-bit integer goes out unquoted; "1.5" or "12a" is
			' quoted as text.
			If Long.TryParse(item, n) Then
				items.Add(CStr(n))
			Else
				If item.Length >= 2 AndAlso item.StartsWith("'") AndAlso item.EndsWith("'") Then
					item = Replace(item.Substring(1, item.Length - 2), "''", "'")
				ElseIf item.Length >= 2 AndAlso item.StartsWith("""") AndAlso item.EndsWith("""") Then
					item = Replace(item.Substring(1, item.Length - 2), """""", """")
				End If
				' Doubling every single quote keeps the item a single string literal whatever it
				' contains.
				items.Add("'" & Replace(item, "'", "''") & "'")
			End If
		Next
		Return String.Join(",", items.ToArray())
	End Function
End Class
