' Collects the options for a daily sales tracker report and supplies a helper that totals an
' outlet's recent sales. The main routine first settles the date range in the shared Module1.cdt1
' and Module1.cdt2, using the company's year bounds or a date dialog. It then shows a selection
' dialog for invoice type, salesmen and companies and turns the ticked rows into comma-separated
' code lists. It pushes those arguments onto the caller's display stack, runs the report routine,
' and returns the stack through retval11. The helper sums sale and/or transfer-out line values for
' one outlet, company and district over the month or three months before a date.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Data.OleDb
Partial Public Class EvneVex


    ''' <summary>
    ''' Returns an outlet's value for one company and district, taken from the period just before
    ''' dt. tp picks the source: 1 is sale lines, 2 is transfer-out lines, and any other value adds
    ''' both. What = 3 averages three months; any other value gives one month. It returns 0 when no
    ''' rows match.
    ''' </summary>
    Private Function as_LastMonthAmt_290712(ByVal constring As String, _
ByVal pname As String, ByVal cname As String, ByVal dname As String, ByVal dt As Date, _
ByVal tp As Integer, ByVal What As Integer, Optional ByVal ConType As Integer = 0) As Double
        On Error Resume Next
        Dim sSql As String, ssql1 As String, TmpSql As String
        Dim fd As Date, td As Date
        Dim ob As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As New ADODB.Recordset

        ' Both windows end the day before dt. For example, dt = 15 Mar gives 15 Dec to 14 Mar when
        ' What = 3, or 15 Feb to 14 Mar otherwise.
        If What = 3 Then
            fd = DateAdd("m", -3, dt)
            td = DateAdd("d", -1, dt)
        Else
            fd = DateAdd("M", -1, dt)
            td = DateAdd("d", -1, dt)
        End If

        ' Each line is worth quantity * Rate - DISCOUNT. Names have single quotes doubled so they
        ' stay inside the SQL literals. Dates go in # delimiters in MM/dd/yyyy form.
        sSql = " SELECT Outlet.pname as OName, cmp.pname as CName, district.districtname as DName, " & _
    " SUM(saledetail.quantity * saledetail.Rate - saledetail.DISCOUNT) As amt" & _
    " FROM (((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
    " INNER JOIN product ON saledetail.pno1 = [product].[pno1])" & _
    " INNER JOIN party cmp ON [product].[company] = cmp.pcode)" & _
    " INNER JOIN party Outlet ON sale.pcode = Outlet.pcode)" & _
    " INNER JOIN district ON Outlet.partydistrict = district.districtno) " & _
    " where cmp.pname = '" & Replace(cname, "'", "''") & "' and district.districtname = '" & Replace(dname, "'", "''") & "' and outlet.pname='" & Replace(pname, "'", "''") & "' " & _
    " and sale.invdate between #" & VB.Format(fd, "MM/dd/yyyy") & _
       "# and #" & VB.Format(td, "MM/dd/yyyy") & _
        "# " & _
    " GROUP BY Outlet.pname, cmp.pname, district.districtname"

        ' This has the same shape and filters as the sales query, but it reads the transferout
        ' tables, so the union below lines up column for column.
        ssql1 = " SELECT Outlet.pname as OName, cmp.pname as CName, district.districtname as DName, " & _
    " SUM(transferoutdetail.quantity * transferoutdetail.Rate - transferoutdetail.DISCOUNT) As amt" & _
    " FROM (((((transferout INNER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" & _
    " INNER JOIN product ON transferoutdetail.pno1 = [product].[pno1])" & _
    " INNER JOIN party cmp ON [product].[company] = cmp.pcode)" & _
    " INNER JOIN party Outlet ON transferout.pcode = Outlet.pcode)" & _
    " INNER JOIN district ON Outlet.partydistrict = district.districtno) " & _
    " where cmp.pname = '" & Replace(cname, "'", "''") & "' and district.districtname = '" & Replace(dname, "'", "''") & "' and outlet.pname='" & Replace(pname, "'", "''") & "' " & _
    " and transferout.invdate between #" & VB.Format(fd, "MM/dd/yyyy") & _
       "# and #" & VB.Format(td, "MM/dd/yyyy") & _
        "# " & _
    " GROUP BY Outlet.pname, cmp.pname, district.districtname"

        If tp = 1 Then
            TmpSql = sSql
        ElseIf tp = 2 Then
            TmpSql = ssql1
        Else
            ' UNION ALL keeps identical rows from both sources rather than merging them. The
            ' grouping then adds the sales and transfer-out amounts into one row, because the
            ' filters fix outlet, company and district.
            TmpSql = " select sum(amt) as amt" & _
                        " from (" & sSql & " union all " & ssql1 & ") group by oname,cname,dname"
        End If
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(TmpSql, cn, CursorTypeEnum.adOpenStatic)
        Dim tamt As Double = 0
        ' The static cursor gives a real RecordCount. Only the first row's amt is read.
        If rs.RecordCount > 0 Then tamt = CDbl(rs.Fields("amt").Value)
        If Not IsNothing(rs) Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If

        ' A three-month total is turned into a monthly figure. For example, 9000 over three months
        ' returns 3000.
        If What = 3 Then 'for 3 months
            If Not IsNothing(rs) Then
                If rs.State = 1 Then rs.Close()
                rs = Nothing
            End If
            as_LastMonthAmt_290712 = tamt / 3
        Else
            If Not IsNothing(rs) Then
                If rs.State = 1 Then rs.Close()
                rs = Nothing
            End If
            as_LastMonthAmt_290712 = tamt
        End If
        cn.Close()
    End Function

    ''' <summary>
    ''' Fills DispStack and DispRecord, runs the report, and returns retval11 only when both code
    ''' lists are non-empty. Every other path returns nothing.
    ''' </summary>
    Public Function as_dailysalestracker_290712_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, _
ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, _
Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        On Error Resume Next
        Dim ob As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' Empties the caller's grid, caption and label before any new output.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""
        Dim iFlag As Integer = 0
        Dim InvType As Integer
        Dim SmanCodes As String, CompCodes As String, sSql As String, sDt1 As String, sDt2 As String
        Dim yf As Date
        Dim sHead As String, sTitle As String, sSman As String, sCompSql As String, sWid1 As String, sWid2 As String, sWid3 As String, sCap2 As String, sCap3 As String
        Dim found As Integer, i As Integer
        Dim frm As Object = myform
        ' Module1.cdt1 and cdt2 hold the working range shared with the date dialog. The steps
        ' below read and overwrite them.
        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2
        Dim sel As String

        ' Without the universal report date, an unset range falls back to the company's yearfrom
        ' and yearto. Otherwise it keeps the passed dates, and the dialog is shown in either case.
        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            sSql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sSql, cn, CursorTypeEnum.adOpenStatic)
            ' CDate("12:00:00 AM") equals an uninitialised Date, so this test catches dates that
            ' were never supplied.
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = CDate("12:00:00 AM") Or (Not IsDate(Module1.cdt2) Or Module1.cdt2 = CDate("12:00:00 AM")) Then
                Module1.cdt1 = CDate(rs.Fields("yearfrom").Value)
                Module1.cdt1.AddDays(-1)
                Module1.cdt2 = CDate(rs.Fields("yearto").Value)
                Module1.cdt1.AddDays(1)
                yf = CDate(rs.Fields("yearfrom").Value)
                Module1.cdt1.AddDays(-1)
            Else
                Module1.cdt1 = cddt1
                Module1.cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 ends the routine without a report.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            ' With the universal report date, the dialog is shown only when a date is unset.
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = CDate("12:00:00 AM") Or (Not IsDate(Module1.cdt2) Or Module1.cdt2 = CDate("12:00:00 AM")) Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If

        ' The US month/day form matches the # date literals used in the queries.
        sDt1 = VB.Format(Module1.cdt1, "MM/dd/yyyy")
        sDt2 = VB.Format(Module1.cdt2, "MM/dd/yyyy")
        cddt1 = Module1.cdt1
        cddt2 = Module1.cdt2
        If Not IsDate(Module1.cdt1) Then Exit Function
        If Not IsDate(Module1.cdt2) Then Exit Function

        ' The pipe-separated header makes two selectable rows in the first grid: Distribution and
        ' TransferOut.
        sHead = "|SL|Distribution,TransferOut"
        sWid1 = "3600"
        ' A 'BLANK' entry with code 0 is joined to the list of parties with accounttype 30.
        sSman = "select 'BLANK' AS PNAME,0 as pcode from party union  Select pname,pcode from party where accounttype=30 order by pname"
        sWid2 = "3600,3600"
        sCap2 = "SalesMan,Code"
        ' Offers only companies whose products appear in sales or transfer-outs within the range.
        ' UNION drops duplicate company rows.
        sCompSql = "Select party.pname, party.pcode from ((sale inner join saledetail on sale.invno=saledetail.invno)" & _
    " inner join product on saledetail.pno1=product.pno1) inner join party on product.company=party.pcode" & _
    " where sale.invdate between #" & VB.Format(Module1.cdt1, "MM/dd/yyyy") & "# and #" & VB.Format(Module1.cdt2, "MM/dd/yyyy") & "#" & _
    " union Select party.pname, party.pcode from ((transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno)" & _
    " inner join product on transferoutdetail.pno1=product.pno1) inner join party on product.company=party.pcode" & _
    " where transferout.invdate between #" & VB.Format(Module1.cdt1, "MM/dd/yyyy") & "# and #" & VB.Format(Module1.cdt2, "MM/dd/yyyy") & "#"
        sWid3 = "3600,3600"
        sCap3 = "Company Name,Code"
        sTitle = "Select Invoice Type / SalesMan / Company Wise"
        Sk_ModCusparty.Sk_LoadCusparty(sHead, 1, "", sWid1, "1,1", 1, cn, 0, "", "", sSman, 0, sCap2, sWid2, "1", 1, cn, sCompSql, 0, sCap3, sWid3, "", 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, sTitle, "", "", False)
        ' When the dialog's reject box is ticked, nothing further happens.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked Then
        Else
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then Exit Function
            ' Column 1 of rows 1 and 2 holds the tick state for Distribution and TransferOut. For
            ' example, ticking only TransferOut gives sel = "0,1".
            sHead = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)
            sSman = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)
            sel = sHead & "," & sSman
            found = 0
            ' Collects the column 3 codes of every ticked salesman row.
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If CDbl(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1)) = 1 Then
                    If SmanCodes = "" Then
                        SmanCodes = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        SmanCodes = SmanCodes & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    found = 1
                End If
            Next
            ' When no salesman is ticked, every row's code is used, so no selection means all.
            If found = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SmanCodes = "" Then
                        SmanCodes = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        SmanCodes = SmanCodes & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                Next
            End If
            found = 0
            ' The company grid follows the same rule: ticked rows, or all rows when none is
            ' ticked.
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 1)) = 1 Then
                    If CompCodes = "" Then
                        CompCodes = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 3)
                    Else
                        CompCodes = CompCodes & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 3)
                    End If
                    found = 1
                End If
            Next
            If found = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If CompCodes = "" Then
                        CompCodes = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 3)
                    Else
                        CompCodes = CompCodes & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 3)
                    End If
                Next
            End If
            ' An empty list means the grid had no data rows. The dialog is closed and no report is
            ' produced.
            If SmanCodes = "" Then
                Sk_ModCusparty.SK_FrmCusparty.Close()
            ElseIf CompCodes = "" Then
                Sk_ModCusparty.SK_FrmCusparty.Close()
            Else
                ' The invoice type uses the helper's tp numbering. Both or neither ticked gives 3
                ' (both sources), TransferOut alone gives 2, and Distribution alone gives 1.
                If sel = "1,1" Or sel = "0,0" Then
                    InvType = 3
                ElseIf sel = "0,1" Then
                    InvType = 2
                ElseIf sel = "1,0" Then
                    InvType = 1
                End If
                Sk_ModCusparty.SK_FrmCusparty.Close()
                ' Slot 0 holds the title and the count 8. Slots 1–10 hold the arguments, so the
                ' same report can be rebuilt from the stack entry.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "DAILY SALES TRACKER SALESMAN WISE|PMS|" & 8
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = SmanCodes
                DispRecord(DispStack, 4) = CompCodes
                DispRecord(DispStack, 5) = CStr(InvType)
                DispRecord(DispStack, 6) = sDt1
                DispRecord(DispStack, 7) = sDt2
                DispRecord(DispStack, 8) = CStr(Module1.cdt1)
                DispRecord(DispStack, 9) = CStr(Module1.cdt2)
                DispRecord(DispStack, 10) = CStr(iFlag)
                as_dailysalestracker_290712(myform, constring, SmanCodes, CompCodes, InvType, sDt1, sDt2, Module1.cdt1, Module1.cdt2, iFlag, LoginOperator, RptMenuPath, RptLegend)
                frm = Nothing
                ' The result holds the new stack depth under key "1" and the record array under
                ' key "2".
                retval11.Clear()
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                cn.Close()
                Return retval11
            End If
        End If
        cn.Close()
    End Function

End Class
