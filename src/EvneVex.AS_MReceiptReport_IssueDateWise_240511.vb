' Lists money receipts written against manual receipt books issued to the parties in Sno, filtered
' on issue date, grouped by collector in the form's grid. Issued book ranges are expanded into the
' shared temp table, and temp is then joined to the money tables, so temp must be cleared first or
' rows from an earlier run would join in.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex
	
	Sub AS_MReceiptReport_IssueDateWise_240511(ByVal Sno As Object, ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String)
		On Error Resume Next
		
		
		Dim n As Object
		Dim AdoConX As Object
		Dim PbarStr As String
		Dim batcp As Object
		Dim op As Object
		Dim smflg As Object
		
		Dim KLL As New clsPmsErrorLog
		Dim ADOCon As New ADODB.Connection
		ADOCon.Open(constring)
		
		Dim str As String
		Dim mstring As String
		Dim s As String
		Dim s1 As String
		Dim xpDt1 As String
		Dim xpDt2 As String
		Dim iRecCount As Long
		Dim iVarLoop As Long
		Dim sman As String
		'    aHold = dHold = goBalance = crBalance = 0
		
		str = ""
		s = ""
		
		' Characters 4-5, 1-2 and 9-10 are rearranged, so a dd/MM/yyyy argument shows in the
		' heading as MM/dd/yy. These strings are used only for display.
		xpDt1 = Mid(p_Dt1, 4, 2) & "/" & Mid(p_Dt1, 1, 2) & "/" & Mid(p_Dt1, 9, 2)
		xpDt2 = Mid(p_Dt2, 4, 2) & "/" & Mid(p_Dt2, 1, 2) & "/" & Mid(p_Dt2, 9, 2)
		
		' n is never assigned, so it compares equal to 0 and the form is shown.
		If n = 0 Then
			myform.Show
		Else
			myform.Hide
		End If
		
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
		myform.Label3.Text = "Manual Receipt Issue Report (According to Issue Date)" & " From " & xpDt1 & " To " & xpDt2
		myform.Text = "Manual Receipt Issue Report (According to Issue Date)"
		
		Dim RsIssue As New ADODB.Recordset
		Dim RSTEMP1 As New ADODB.Recordset
		
		' Sno goes into the IN list as it stands, so it must already be a comma-separated list of
		' party codes.
		mstring = "SELECT MReceiptissue.Issueno, MReceiptissue.Issuedate, MReceiptissue.Pcode, " & "MReceiptissue.SeriesName, MReceiptissue.Fromno, MReceiptissue.Tono," & "party.pname From party left outer join MReceiptissue " & " on MReceiptissue.pcode=party.pcode " & "WHERE (MReceiptissue.Pcode IN (" & Sno & ")) AND MReceiptissue.issuedate BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "# order by party.pname"
		
		If RsIssue.State = 1 Then RsIssue.Close()
		RsIssue.Open(mstring, ADOCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		
		Dim iTotalAmount As Double
		Dim Total As Double
		Dim IRECNO As Long
		Dim CNT As Long
		Dim ICOUNT As Long
		
		
		IRECNO = 0
		ICOUNT = 0
		
		' With no issued books the sub returns before clearing temp, so temp and the grid are left
		' untouched.
		If RsIssue.RecordCount = 0 Then
			RsIssue.Close()
			ADOCon.Close()
			Exit Sub
		End If
		
		Dim JJ As Integer
		JJ = 0
		
		
		ADOCon.Execute("Delete * from [temp]")
		Do While Not RsIssue.EOF
			' Each book's range becomes temp rows prefixed with its series name. A party code of 0
			' leaves dlong empty, since grouping here is by collector.
			AS_GenrateTheListofNO_I_240511(CLng(RsIssue.Fields("fromno").Value), CLng(RsIssue.Fields("tono").Value), IIf(IsDBNull(RsIssue.Fields("SeriesName").Value), "", RsIssue.Fields("SeriesName").Value), 0, ADOCon)
			RsIssue.MoveNext()
			JJ = JJ + 1
		Loop 
		RsIssue.MoveFirst()
		
		batcp = 0
		' The inner join on temp.dstring = money.MRecno keeps only receipts numbered inside an
		' issued book, and only Cr detail lines are read. Ordering by collector and then mno keeps
		' each collector's rows together, which the grouping loop needs.
		op = "SELECT money.mno, money.mdate, moneydetail.cramount, party_1.pname, money.narration, " & " party.pname as sman, temp.dstring, " & "[money].mop,[money].mopdate,[money].mopno,[money].mopbank,[money].moppay,[money].cleardate " & "FROM ((temp INNER JOIN ([money] LEFT JOIN moneydetail ON money.mno = moneydetail.mno) ON " & "temp.dstring = money.MRecno) LEFT JOIN party ON money.Collectedby = party.pcode) " & "LEFT JOIN party AS party_1 ON moneydetail.pcode = party_1.pcode where moneydetail.acctype='Cr' Order by party.pname,[money].mno"
		
		
		If RSTEMP1.State = 1 Then RSTEMP1.Close()
		RSTEMP1.Open(op, ADOCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		
		s1 = "Manual Receipt Issue Report (According To Issued Date)" & " From " & xpDt1 & " To  " & xpDt2
		If n = 0 Then
		End If
		
		If RSTEMP1.RecordCount > 0 Then
			iRecCount = RSTEMP1.RecordCount + 1
			iVarLoop = 1
			PbarStr = "Gathering Information....."
			
			' Rows are appended to whatever the grid already holds. Rows is never reset here.
			With myform.MSHFlexGrid1
				.FixedCols = 0
				.FixedRows = 1
				
				Do While Not RSTEMP1.EOF
					
					' A header row opens when the collector changes. A null collector forms the
					' group BLANK, and because sman starts empty, the first row always opens a
					' group.
					If sman = "" Or sman <> IIf(IsDBNull(RSTEMP1.Fields("sman").Value) = True, "BLANK", RSTEMP1.Fields("sman").Value) Then
						.Rows = .Rows + 1
						.TextMatrix(.Rows - 1, 0) = IIf(IsDBNull(RSTEMP1.Fields("sman").Value) = True, "BLANK", RSTEMP1.Fields("sman").Value)
						.Row = .Rows - 1
						.Col = 0
						.CellBackColor = Color.Yellow
						.CellFontBold = True
						sman = IIf(IsDBNull(RSTEMP1.Fields("sman").Value) = True, "BLANK", RSTEMP1.Fields("sman").Value)
						CNT = 0
						ICOUNT = ICOUNT + 1
					End If
					
					.Rows = .Rows + 1
					.TextMatrix(.Rows - 1, 0) = CStr(RSTEMP1.Fields("dstring").Value)
					.TextMatrix(.Rows - 1, 1) = RSTEMP1.Fields("mno").Value
					.TextMatrix(.Rows - 1, 2) = Format(RSTEMP1.Fields("mdate").Value, "dd/MM/yy")
					.TextMatrix(.Rows - 1, 3) = Format(RSTEMP1.Fields("cramount").Value, "#0.00")
					iTotalAmount = iTotalAmount + RSTEMP1.Fields("cramount").Value
					Total = Total + RSTEMP1.Fields("cramount").Value
					.TextMatrix(.Rows - 1, 4) = RSTEMP1.Fields("pname").Value
					.TextMatrix(.Rows - 1, 5) = IIf(IsDBNull(RSTEMP1.Fields("narration").Value) = True, "", RSTEMP1.Fields("narration").Value)
					
					Dim strMOP As String
					strMOP = ""
					If RSTEMP1.Fields("mop").Value = "C" Then
						strMOP = "CASH"
					ElseIf RSTEMP1.Fields("mop").Value = "H" Then 
						strMOP = "CHEQUE"
					End If
					.TextMatrix(.Rows - 1, 6) = strMOP
					
					Dim strno As String
					Dim strdate As String
					Dim strbank As String
					Dim strpay As String
					Dim strclear As String
					' These labels stand in for null or empty payment fields. A filled clear date
					' replaces its label with no prefix.
					strno = "MOP N."
					strdate = "MOP Dat."
					strbank = "Ban."
					strpay = "MOP Pa."
					strclear = "Clear Dat."
					
					If IsDBNull(RSTEMP1.Fields("mopno").Value) = False And RSTEMP1.Fields("mopno").Value <> "" Then strno = "N." & RSTEMP1.Fields("mopno").Value
					If IsDBNull(RSTEMP1.Fields("mopdate").Value) = False Then strdate = "Dat." & Format(RSTEMP1.Fields("mopdate").Value, "dd/MM/yy")
					If IsDBNull(RSTEMP1.Fields("mopbank").Value) = False And RSTEMP1.Fields("mopbank").Value <> "" Then strbank = "Ban." & RSTEMP1.Fields("mopbank").Value
					If IsDBNull(RSTEMP1.Fields("moppay").Value) = False And RSTEMP1.Fields("moppay").Value <> "" Then strpay = "Pa." & RSTEMP1.Fields("moppay").Value
					If IsDBNull(RSTEMP1.Fields("cleardate").Value) = False Then strclear = Format(RSTEMP1.Fields("cleardate").Value, "dd/MM/yy")
					
					' Payment details are shown only for cheques.
					If RSTEMP1.Fields("mop").Value = "H" Then
						.TextMatrix(.Rows - 1, 7) = strno & ", " & strdate & ", " & strbank & ", " & strpay & ", " & strclear
					Else
						.TextMatrix(.Rows - 1, 7) = ""
					End If
					CNT = CNT + 1
					
					' This reads one row ahead. At EOF smflg is empty, which differs from the
					' current group name and so closes the last group.
					RSTEMP1.MoveNext()
					smflg = ""
					
					If RSTEMP1.EOF = True Then
						smflg = ""
					Else
						smflg = IIf(IsDBNull(RSTEMP1.Fields("sman").Value) = True, "BLANK", RSTEMP1.Fields("sman").Value)
					End If
					If sman <> smflg Then
						' Only groups with more than one receipt get a subtotal. Receipts of 100
						' and 250 show SMan TOTA.2 and 350.00.
						If CNT > 1 Then
							.Rows = .Rows + 1
							.TextMatrix(.Rows - 1, 0) = "SMan TOTA." & CStr(CNT)
							.TextMatrix(.Rows - 1, 3) = Format(iTotalAmount, "#0.00")
							.Row = .Rows - 1
							.Col = 0
							.CellFontBold = True
							.CellFontItalic = True
							.Col = 3
							.CellFontBold = True
							.CellFontItalic = True
						End If
						' Both values are reset even when no subtotal row was written, so a single
						' receipt's amount never carries into the next group.
						CNT = 0
						iTotalAmount = 0
					End If
				Loop 
				' ICOUNT counts collector groups, not receipts. The grand total needs two or more
				' groups and sits in the middle of three added rows.
				If ICOUNT > 1 Then
					.Rows = .Rows + 3
					.TextMatrix(.Rows - 2, 0) = "GRAND TOTA.:" & CStr(ICOUNT)
					.TextMatrix(.Rows - 2, 3) = Format(Total, "#0.00")
					.Row = .Rows - 2
					.Col = 0
					.CellFontBold = True
					.CellBackColor = Color.Yellow
					.Col = 3
					.CellFontBold = True
					.CellBackColor = Color.Yellow
				End If
				
				.FixedCols = 0
				.FixedRows = 1
				.Col = 0
				.Row = 2
			End With
		End If
		
		If ADOCon.State = 1 Then ADOCon.Close()
	End Sub
	
End Class
