Option Strict Off
Option Explicit On

Partial Public Class EvneVex
	
	''' <summary>
	''' This asks for the period, invoice type, date basis and suppliers, records them on the
	''' display stack, runs the register, and returns retval11.
	''' </summary>
	Function PurchaseRegisterSingleCompany_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		
        ' A failing statement below is skipped instead of raised, and the next one still runs.
        On Error Resume Next

        Dim t As New clsPmsErrorLog
		Dim cn2 As New ADODB.Connection
		cn2.Open(constring)
		
		' The current display is cleared before the selection dialogs open.
		myform.MSHFlexGrid1.Rows = 0 'Clear display
        myform.MSHFlexGrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        Dim rs As New ADODB.Recordset
        Dim strsql As String
        strsql = "select * from parameter"
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(strsql, cn2, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim cursizesize As String
        cursizesize = rs.Fields("billseriessize").Value
        Dim godown As Integer
        If Not IsDBNull(rs.Fields("godown").Value) Then
            godown = 1 ' 1 means godown is active.
        End If
        rs.Close()
        'One message box will come up for first reports==========================================
        '===in every report there will be changes as per report heading/different date reqd======
        '===be carefull copy the code of the required report only=================================
        '========================================================================================
        cdt1 = cddt1
        cdt2 = cddt2
        Dim dteyearfrom As Date
        If Not UseReportDateUniv Then
            Dim rsCompany As New ADODB.Recordset
            strsql = "SELECT yearfrom, yearto,prefix From company"
            rsCompany.Open(strsql, cn2, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' An unset Date equals midnight of the default date, so a period that is missing or
            ' unset falls back to the company's financial year.
            If (Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM")) Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = CDate(rsCompany.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rsCompany.Fields("yearto").Value)
                cdt1.AddDays(1)
                dteyearfrom = CDate(rsCompany.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If
            rsCompany.Close()
            ' A return of 5 ends the report before anything is pushed on the display stack.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn2.Close() : Exit Function
        Else
            If (Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM")) Or (Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn2.Close() : Exit Function
            Else
            End If
        End If
        Dim cdt1s, cdt2s As String ' change it according to the calling form 
        ' The period is written month first for the # date literals in the SQL below, whatever the
        ' machine's date format.
        cdt1s = Format(cdt1, "MM/dd/yyyy")
        cdt2s = Format(cdt2, "MM/dd/yyyy") ' change it according to the calling form
        cddt1 = cdt1 : cddt2 = cdt2
        Dim tables As String
        tables = "|SL|Purchase, Transferin"
        Dim List1a As String
        List1a = "Select type"
        Dim strsize1 As String
        strsize1 = "2000"
        Dim chkinc1 As String
        chkinc1 = "1"
        Dim strsql1 As String 'set the query in specific format...there is no change only check once whether comma is there or not 
        ' UNION removes duplicate rows, so a supplier with both purchases and transfers in the
        ' period is listed once. Only parties with accounttype 2 are offered.
        strsql1 = "SELECT party.PNAME AS PNAME,party.PCODE AS PCODE FROM party LEFT JOIN purchase ON purchase.pcode=party.pcode where (purchase.invdate between # " & cdt1s & "# and # " & cdt2s & " # or purchase.sdate between # " & cdt1s & "# and # " & cdt2s & " #) AND party.accounttype=2 UNION SELECT party.PNAME AS PNAME,party.PCODE AS PCODE FROM party LEFT JOIN transferin ON transferin.pcode=party.pcode where (TRANSFERin.invdate between # " & cdt1s & "# and # " & cdt2s & " # or TRANSFERin.invdate between # " & cdt1s & "# and # " & cdt2s & " #) AND party.accounttype=2 ORDER BY pname"

        Dim hdrstr As String
        hdrstr = "Party Name, Pcode"
        Dim colstr As String
        colstr = "4000,1000"
        Dim headerrowschk As String
        headerrowschk = "1,1" '1 means Bold and 0 means not bold
        'chkinc1=1 means checkbox is required in bos list so make it 1 othewise "              0
        Dim lstmsg As String
        'Set Mainmsg string to display message in list form.
        lstmsg = "Select Invoice Type / Date / Party Wise"
        'SK_SingleListDialog(strSql(by Server), chkinc, List1a Array(provide descrption only), itemstr, chkinc, con, cursize(Numeric only), ApscolwidthStr, loose focus= 0 otherwise 1, Optional key column string (pass 0 otherwise), Optional qty Column string(pass 0 otherwise), Optional rate column string(pass 0 ), Optional amt column string,Optional ListSlectstr for validation) 
        ' strsql can be a string or an array according to dropdown list(list1a).
        Call Sk_LoadCusparty(tables, 1, List1a, strsize1, chkinc1, 1, cn2, 0, "", "", "|SL|INV DATE, REC DATE ", 1, List1a, strsize1, chkinc1, 2, cn2, strsql1, 0, hdrstr, colstr, headerrowschk, 1, cn2, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, lstmsg, "", "", False)
        'check for rejection of report
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            MsgBox("User has aborted report preparation!", MsgBoxStyle.Information, "Report Cancel")
            cn2.Close()
            Exit Function
        End If

        Dim fldflag As Integer
        ' A header-only option grid leaves nothing to choose, so the picker is closed and the
        ' report ends.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            SK_FrmCusparty.Close()
            Exit Function
        Else
            ' Both invoice types checked, or neither, gives fldflag 1; only row 1 gives 2; only
            ' row 2 gives 3. Nothing checked is treated as everything.
            If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                fldflag = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                fldflag = 2
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                fldflag = 3
            End If
        End If
        Dim dtflag As String
        ' dtflag is Invdate when the first date option is checked, and sdate otherwise.
        If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 Then
            dtflag = "Invdate"
        Else
            dtflag = "sdate"
        End If

        Dim Int_RowCount As Long
        Dim sk_retval1 As String
        Dim sk_retval As String
        Dim inrowcnt As Integer
        Dim Int_rowcount2 As Integer
        ' A header-only supplier grid means no supplier had entries in the period.
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then cn2.Close() : Exit Function
        ' Checked supplier rows are joined with commas, column 3 into sk_retval1 and column 2 into
        ' sk_retval, in grid order. For example, two checked rows with column 3 "A1" and "B2" give
        ' "A1,B2".
        For Int_RowCount = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Int_RowCount, 1) = 1 Then
                If sk_retval1 = "" Then
                    sk_retval1 = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Int_RowCount, 3)
                Else
                    sk_retval1 = sk_retval1 & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Int_RowCount, 3)
                End If
                If sk_retval = "" Then
                    sk_retval = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Int_RowCount, 2)
                Else
                    sk_retval = sk_retval & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Int_RowCount, 2)
                End If
                Int_rowcount2 = Int_rowcount2 + 1
                inrowcnt = inrowcnt + 1
            End If
        Next
        ' If no supplier was checked, every listed supplier is taken, so an untouched list reports
        ' all of them.
        If inrowcnt = 0 Then
            For Int_RowCount = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If sk_retval1 = "" Then
                    sk_retval1 = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Int_RowCount, 3)
                Else
                    sk_retval1 = sk_retval1 & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Int_RowCount, 3)
                End If

                If sk_retval = "" Then
                    sk_retval = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Int_RowCount, 2)
                Else
                    sk_retval = sk_retval & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(Int_RowCount, 2)
                End If

                Int_rowcount2 = Int_rowcount2 + 1

            Next
        End If
        ' The function exits before DispStack is raised, so an empty selection leaves the stack as
        ' it was.
        If sk_retval = "" Then
            cn2.Close()
            Exit Function
        End If
        ' This pushes a new level holding the menu path with id 5, the form, the connection string
        ' and the chosen selections, for drill-down navigation.
        DispStack = DispStack + 1  'increment disp stack
        DispRecord(DispStack, 0) = "Purchase Regiser(supplier detail)" & "|PMS|" & CStr(5) 'get menu path and add menuid at end
        DispRecord(DispStack, 1) = myform 'set form object
        DispRecord(DispStack, 2) = constring 'set constring
        DispRecord(DispStack, 3) = cdt1s
        DispRecord(DispStack, 4) = cdt2s
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = sk_retval1
        DispRecord(DispStack, 8) = sk_retval
        DispRecord(DispStack, 9) = dtflag
        DispRecord(DispStack, 10) = CStr(fldflag)
        DispRecord(DispStack, 11) = CStr(dteyearfrom)

        'now call main function and after that in the called function ..in last write this code 
        Call PurchaseRegisterSingleCompany(myform, constring, cdt1s, cdt2s, cdt1, cdt2, sk_retval1, sk_retval, dtflag, fldflag, dteyearfrom, LoginOperator, RptMenuPath, RptLegend, letterformat)
        'following 4 lines rarely change wherever used
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn2.Close()
        PurchaseRegisterSingleCompany_Main = retval11
	End Function
End Class
