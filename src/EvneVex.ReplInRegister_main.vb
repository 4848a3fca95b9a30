' Builds a replacement-in register for a date range and a set of parties, then records what was
' shown so the display can be revisited. It first settles the range: the passed dates are used if
' valid, otherwise the company's year bounds, and a date dialog can cancel the run. Parties with
' replacement-in records in that range are listed in a picker whose grid is read back into a
' comma-separated code list. The range and list are pushed onto the display stack, ReplInRegister
' produces the report, and RETVAL11 returns the stack.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class EvneVex

	Function ReplInRegister_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
		' Any failing step is skipped and execution carries on, so later steps can run on a closed
		' connection or unset values.
		On Error Resume Next
		Dim LErr As New clsPmsErrorLog
		Dim con As New ADODB.Connection
		con.Open(constring)
		myform.mshflexgrid1.rows = 0
		myform.mshflexgrid1.set_cols(0)
		myform.label3.text = ""
		myform.text = ""
		' cdt1 and cdt2 are not declared here, so the range chosen below stays on the instance
		' after the call.
		cdt1 = cddt1
		cdt2 = cddt2
		Dim c As Integer
		Dim rs As ADODB.Recordset
		Dim strsql As String
		Dim strdatepart As System.DateTime
		Dim partycode As Integer
		If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            strsql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(strsql, con, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date comparing equal to the bare midnight string counts as unset, which brings in
            ' the company year bounds.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rs.Fields("yearto").Value)
                cdt1.AddDays(1)
                strdatepart = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog return of 5 ends the run after closing the connection, before any party
            ' query.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                con.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    con.Close()
                    Exit Function
                End If
            End If
        End If
        Dim xc As String, xd As String
		' The MM/dd/yyyy text is embedded between # delimiters in the SQL and stored on the
		' display stack.
		xc = Format(cdt1, "MM/dd/yyyy")
		xd = Format(cdt2, "MM/dd/yyyy")
		cddt1 = cdt1
		cddt2 = cdt2
		Dim strQuery, HeadingName, TitleName As String, widths, align As String
		Dim strParty As String
		Dim xflag As Integer
		' DISTINCT gives one picker row per party even when it has many replacement records in the
		' range.
		strQuery = "SELECT DISTINCT party.pname AS PNAME, party.pcode AS PCODE FROM party RIGHT JOIN replacein ON replacein.pcode=party.pcode WHERE party.accounttype IN(1,2)AND replacein.CREDITDATE between # " & xc & "# and # " & xd & "#  ORDER BY PNAME"
		HeadingName = "PARTY NAME, PCODE"
		widths = "3500,1500"
		align = "1,1"
		TitleName = "Select Party Wise Report"
        sk_LoadCusparty(strQuery, 0, HeadingName, widths, align, 1, con, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, TitleName, "", "", False)
		' Checking the reject box cancels the whole report.
		If SK_FrmCusparty.cbCheckReject.Checked = True Then
			SK_FrmCusparty.Close()
			con.Close()
			Exit Function
		End If
		xflag = 0
		' Row 0 is the header, so a single row means no party matched.
		If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
			SK_FrmCusparty.Close()
			con.Close()
			Exit Function
		End If
		' Column 1 holding 1 marks a ticked row; column 3 holds its code, so ticked codes 12 and
		' 40 give "12,40".
		For c = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
			If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(c, 1) = 1 Then
				If strParty = "" Then
					strParty = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(c, 3)
				Else
					strParty = strParty & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(c, 3)
				End If
				partycode = partycode + 1
				xflag = xflag + 1
			End If
		Next 
		' With nothing ticked, every listed party is used.
		If xflag = 0 Then
			For c = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
				If strParty = "" Then
					strParty = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(c, 3)
				Else
					strParty = strParty & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(c, 3)
				End If
				partycode = partycode + 1
			Next 
		End If
		SK_FrmCusparty.Close()
		con.Close()
        If strParty = "" Then Exit Function


        ' DispStack and DispRecord are handed back through RETVAL11, which carries the new stack
        ' entry to the caller.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Replace In Report All|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = xc
        DispRecord(DispStack, 4) = xd
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = strParty
        ReplInRegister(myform, constring, xc, xd, cdt1, cdt2, strParty, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        RETVAL11.add("1", DispStack)
        RETVAL11.add("2", DispRecord)
        ReplInRegister_main = RETVAL11
    End Function


End Class
