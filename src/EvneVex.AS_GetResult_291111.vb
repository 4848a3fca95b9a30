' Builds a root coverage report from sales and transfer-out invoices. The public sub settles a
' date range into the class-level cdt1 and cdt2, shows a selection form for headquarters
' (districts), companies and data source, and turns the ticked rows into comma-separated code
' lists before handing them to the report preparation routine. The result function takes such code
' lists, turns them into SQL IN lists and runs three queries over sales, transfers out or both. It
' returns a party count, an amount total and an invoice-row count joined by colons. It reads cdt1
' and cdt2, so those dates must be assigned before it runs.
Imports ADODB

Partial Public Class EvneVex

    ''' <summary>
    ''' Returns "cnt1:cnt2:cnto" for the companies in CompCode, the districts in HCode and invoice
    ''' dates from cdt1 to cdt2. cnt1 is the number of party rows, cnt2 is the sum of quantity ×
    ''' rate, and cnto is the number of distinct invoice/district/company rows. DataFrom 1 reads
    ''' sales only, 2 reads transfers out only, and any other value reads both. For example, 12
    ''' parties, 45000.5 in amounts and 30 rows give "12:45000.5:30".
    ''' </summary>
    Public Function AS_GetResult_291111(ByVal constring As String, ByVal CompCode As String, ByVal HCode As String, ByVal DataFrom As Integer) As String
        ' Errors are not raised to the caller; execution carries on at the statement after the one
        ' that failed.
        On Error Resume Next
        Dim myerrorlog As New clsPmsErrorLog
        Dim ssql As String
        Dim ssql1 As String
        Dim ssql2 As String
        Dim MyRecordSet As New ADODB.Recordset
        Dim cnt1 As Double = 0
        Dim cnt2 As Double = 0
        Dim cnto As Double = 0
        Dim myCn As New ADODB.Connection
        myCn.Open(constring)
        ' Both lists are normalized before they are spliced into IN (...) clauses, so "3, 5"
        ' becomes 3,5 and abc becomes 'abc'.
        CompCode = AS_SqlInList(CompCode)
        HCode = AS_SqlInList(HCode)
        ' For each party, counts the sale invoices that hold at least one product of a chosen
        ' company, keeping only parties whose district is in HCode and invoices dated between cdt1
        ' and cdt2 inclusive.
        ssql = " SELECT DISTINCT sale.pcode, party.pname, party.status, " _
                & "district.districtname, COUNT(sale.invno) AS TotInv FROM ((sale LEFT OUTER JOIN " _
                & "party ON sale.pcode = party.pcode) LEFT OUTER JOIN district ON " _
                & "party.partydistrict = district.districtno) " _
                & " WHERE (sale.invno IN (SELECT DISTINCT saledetail.invno FROM  " _
                & "(saledetail INNER JOIN product ON saledetail.pno1 = " _
                & "[product].[pno1]) WHERE ([product].[company] IN (" & CompCode & ")))) AND (party.partydistrict IN (" & _
                 "" & HCode & ")) AND  sale.invdate " _
                & "BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#" _
                & " GROUP BY sale.pcode, party.pname, party.status, district.districtname"
        ' Same count as the sale query, taken from transferout and transferoutdetail instead.
        ssql1 = " SELECT DISTINCT transferout.pcode, party.pname, party.status, " _
                & "district.districtname, COUNT(transferout.invno) AS TotInv FROM ((transferout LEFT OUTER JOIN " _
                & "party ON transferout.pcode = party.pcode) LEFT OUTER JOIN district ON " _
                & "party.partydistrict = district.districtno) " _
                & " WHERE (transferout.invno IN (SELECT DISTINCT transferoutdetail.invno FROM  " _
                & "(transferoutdetail INNER JOIN product ON transferoutdetail.pno1 = " _
                & "[product].[pno1]) WHERE ([product].[company] IN (" & CompCode & ")))) AND (party.partydistrict IN (" & _
                 "" & HCode & ")) AND  transferout.invdate " _
                & "BETWEEN #" & Format(cdt1, "MM/dd/yyyy") & "# AND #" & Format(cdt2, "MM/dd/yyyy") & "#" _
                & " GROUP BY transferout.pcode, party.pname, party.status, district.districtname"

        If DataFrom = 1 Then
            ssql2 = ssql
        ElseIf DataFrom = 2 Then
            ssql2 = ssql1
        Else
            ' With both sources, a party found in each gives one row whose TotInv is the sum of
            ' the two counts, so cnt1 still counts parties, not party/source pairs.
            ssql2 = "Select pcode,pname,status,districtname,sum(totInv) as totInv from (" _
                & ssql & " union all " & ssql1 & ") group by pcode,pname,status,districtname"
        End If

        MyRecordSet = Nothing
        MyRecordSet = New ADODB.Recordset
        ' A static cursor makes RecordCount return the real number of rows rather than -1.
        MyRecordSet.Open(ssql2, myCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If MyRecordSet.RecordCount > 0 Then
            ' Only the number of rows is kept; the TotInv values themselves are never read.
            cnt1 = MyRecordSet.RecordCount
            MyRecordSet.Filter = ""

        End If
        ssql = ""
        ssql1 = ""
        ssql2 = ""
        ' Sums quantity × rate of sale detail lines per district. A district with no match in the
        ' district table is reported as 'BLANK' with number 0, the same placeholder the selection
        ' list offers.
        ssql = " SELECT SUM(saledetail.quantity * saledetail.rate) AS totAmt," _
                & " iif(district.districtname is null,'BLANK',district.districtname) AS hqtrname,iif(district.districtnO Is Null, 0, district.districtnO) As hqtrNO FROM" _
                & " (((((sale LEFT OUTER JOIN saledetail ON sale.invno = saledetail.invno) " _
                & "LEFT OUTER JOIN product ON saledetail.pno1 = [product].[pno1]) " _
                & "LEFT OUTER JOIN party CompanyTbl ON [product].[company] = CompanyTbl.pcode) " _
                & "LEFT OUTER JOIN party PartyTbl ON sale.pcode = PartyTbl.pcode) " _
                & "LEFT OUTER JOIN  district ON PartyTbl.partydistrict = district.districtno) " _
                & "where [product].[company] in (" & CompCode & ") and " _
                & "partyTbl.partydistrict in (" & HCode & ") and " _
                & "sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " _
                & "GROUP BY district.districtname,district.districtno"
        ssql1 = " SELECT SUM(transferoutdetail.quantity * transferoutdetail.rate) AS totAmt," _
                & " iif(district.districtname is null,'BLANK',district.districtname) AS hqtrname,iif(district.districtnO Is Null, 0, district.districtnO) As hqtrNO FROM" _
                & " (((((transferout LEFT OUTER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " _
                & "LEFT OUTER JOIN product ON transferoutdetail.pno1 = [product].[pno1]) " _
                & "LEFT OUTER JOIN party CompanyTbl ON [product].[company] = CompanyTbl.pcode) " _
                & "LEFT OUTER JOIN party PartyTbl ON transferout.pcode = PartyTbl.pcode) " _
                & "LEFT OUTER JOIN  district ON PartyTbl.partydistrict = district.districtno) " _
                & "where [product].[company] in (" & CompCode & ") and " _
                & "partyTbl.partydistrict in (" & HCode & ") and " _
                & "transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# " _
                & "GROUP BY district.districtname,district.districtno"

        If DataFrom = 1 Then
            ssql2 = ssql
        ElseIf DataFrom = 2 Then
            ssql2 = ssql1
        Else
            ' With both sources, amounts are added per district across sales and transfers out
            ' before cnt2 totals them.
            ssql2 = "Select sum(totAmt) as totAmt,hqtrname,hqtrno from (" _
                & ssql & " union all " & ssql1 & ") group by hqtrname,hqtrno"
        End If

        ' The district recordset is closed and released before the third query reuses the
        ' variable.
        If Not IsNothing(MyRecordSet) Then
            If MyRecordSet.State = ADODB.ObjectStateEnum.adStateOpen Then
                MyRecordSet.Close()
            End If
            MyRecordSet = Nothing
        End If
        MyRecordSet = Nothing
        MyRecordSet = New ADODB.Recordset
        MyRecordSet.Open(ssql2, myCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If MyRecordSet.RecordCount > 0 Then
            ' totAmt is summed over every district row. With no rows, cnt2 stays 0.
            Do While Not MyRecordSet.EOF
                cnt2 = cnt2 + CDbl(MyRecordSet.Fields!TotAmt.Value)
                MyRecordSet.MoveNext()
            Loop
        End If
        ssql = ""
        ssql1 = ""
        ssql2 = ""
        ' Returns one row per distinct invoice number, district and company, so an invoice with
        ' products from two chosen companies counts twice in cnto.
        ssql = " SELECT distinct saledetail.invno, iif(district.districtname is null,'BLANK',district.districtname) AS hqtrname," _
                & "iif(district.districtnO is null,0,district.districtnO) AS hqtrNO,CompanyTbl.pname as CompanyName," _
                & "CompanyTbl.pcode as CompanyNo FROM" _
                & " (((((sale LEFT OUTER JOIN saledetail ON sale.invno = saledetail.invno) " _
                & "LEFT OUTER JOIN product ON saledetail.pno1 = product.pno1) " _
                & "LEFT OUTER JOIN party CompanyTbl ON product.company = CompanyTbl.pcode) " _
                & "LEFT OUTER JOIN party PartyTbl ON sale.pcode = PartyTbl.pcode) " _
                & "LEFT OUTER JOIN district ON PartyTbl.partydistrict = district.districtno) " _
                & "where [product].[company] in (" & CompCode & ") and " _
                & "partyTbl.partydistrict in (" & HCode & ")  and " _
                & "sale.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"
        ssql1 = " SELECT distinct transferoutdetail.invno, iif(district.districtname is null,'BLANK',district.districtname) AS hqtrname," _
                & "iif(district.districtnO is null,0,district.districtnO) AS hqtrNO,CompanyTbl.pname as CompanyName," _
                & "CompanyTbl.pcode as CompanyNo FROM" _
                & " (((((transferout LEFT OUTER JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " _
                & "LEFT OUTER JOIN product ON transferoutdetail.pno1 = product.pno1) " _
                & "LEFT OUTER JOIN party CompanyTbl ON product.company = CompanyTbl.pcode) " _
                & "LEFT OUTER JOIN party PartyTbl ON transferout.pcode = PartyTbl.pcode) " _
                & "LEFT OUTER JOIN district ON PartyTbl.partydistrict = district.districtno) " _
                & "where [product].[company] in (" & CompCode & ") and " _
                & "partyTbl.partydistrict in (" & HCode & ")  and " _
                & "transferout.invdate between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "#"

        If DataFrom = 1 Then
            ssql2 = ssql
        ElseIf DataFrom = 2 Then
            ssql2 = ssql1
        Else
            ' The combined query has no outer DISTINCT, so a number used by both a sale and a
            ' transfer-out invoice is counted once for each.
            ssql2 = "Select " _
        & "invno,hqtrname,hqtrno,companyname,companyno from (" & ssql & " union all " & ssql1 & ")"
        End If

        If MyRecordSet.State = ADODB.ObjectStateEnum.adStateOpen Then MyRecordSet.Close()
        MyRecordSet = Nothing
        MyRecordSet = New ADODB.Recordset
        MyRecordSet.Open(ssql2, myCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' cnto is simply the row count of this static recordset.
        cnto = CDbl(MyRecordSet.RecordCount)
        If Not IsNothing(MyRecordSet) Then
            If MyRecordSet.State = ADODB.ObjectStateEnum.adStateOpen Then
                MyRecordSet.Close()
            End If
            MyRecordSet = Nothing
        End If
        If myCn.State = ADODB.ObjectStateEnum.adStateOpen Then myCn.Close()
        ' Doubles are turned into text with the current culture, so cnt2 can carry the local
        ' decimal separator; the ':' separators keep the three parts apart.
        Return cnt1 & ":" & cnt2 & ":" & cnto
    End Function

    ''' <summary>
    ''' Turns a comma-separated code list into an SQL literal list. Finite numbers stay bare and
    ''' everything else becomes a single-quoted string, so " 7 , abc" gives 7,'abc'.
    ''' </summary>
    Private Shared Function AS_SqlInList(ByVal codeList As String) As String
        ' A null list yields an empty result rather than an exception.
        If codeList Is Nothing Then Return ""
        Dim items() As String = codeList.Split(","c)
        For i As Integer = 0 To items.Length - 1
            Dim item As String = items(i).Trim()
            Dim num As Double
            ' The Float style with the invariant culture accepts a sign, a '.' decimal point, an
            ' exponent and surrounding spaces, so "1e3" stays unquoted. NaN and Infinity parse but
            ' are quoted, so "NaN" gives 'NaN'.
            If Double.TryParse(item, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, num) _
                AndAlso Not Double.IsNaN(num) AndAlso Not Double.IsInfinity(num) Then
                items(i) = item
            Else
                ' One existing layer of quotes is removed and its doubled quotes are unescaped, so
                ' both 'O''Neil' and O'Neil end as 'O''Neil' instead of being quoted twice.
                If item.Length >= 2 AndAlso item.StartsWith("'") AndAlso item.EndsWith("'") Then
                    item = item.Substring(1, item.Length - 2).Replace("''", "'")
                End If
                ' Doubling the embedded quotes keeps each item a single string literal inside the
                ' IN list.
                items(i) = "'" & item.Replace("'", "''") & "'"
            End If
        Next
        Return String.Join(",", items)
    End Function

    ''' <summary>
    ''' Drives the report. It resolves the date range, lets the user pick districts, companies and
    ''' the source, then calls AS_PrepairReport_291111_g170318 and shows myform. It returns without
    ''' a report when the date dialog returns 5, the selection is rejected or a code list ends up
    ''' empty.
    ''' </summary>
    Public Sub as_RootCoverageReport_291111_Main_g170318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next

        Dim icnt As Object
        Dim sSql As String, SyDt As String, EyDt As String, sSqlhqtr As String, GrdTitle2 As String, GrdTitle3 As String
        Dim HqtrColW As String, CmpyColW As String
        Dim frmMain As New ADODB.Connection
        frmMain.Open(constring)
        'clear  Frm Coverage info 
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)

        Dim iHqtr As Integer = 0
        Dim h_bln As Boolean = False
        With myform
            .Label3.Text = ""
            .Text = "Root Coverage Report"
        End With
        Dim MyRecordSet As ADODB.Recordset
        ' The class-level dates are set first; AS_GetResult_291111 builds its date filters from
        ' them.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            MyRecordSet = New ADODB.Recordset
            sSql = "SELECT yearfrom, yearto,prefix From company"
            MyRecordSet.Open(sSql, frmMain, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' Comparing a Date with "12:00:00 AM" converts the string to the default Date value,
            ' so this catches dates that were never set. If either date is unset, both fall back
            ' to the company's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = MyRecordSet.Fields!yearfrom.Value
                cdt1.AddDays(-1)
                cdt2 = MyRecordSet.Fields!yearto.Value
                cdt1.AddDays(1)
                h_cdt1 = MyRecordSet.Fields!yearfrom.Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            MyRecordSet.Close()
            ' In this branch the date dialog always appears. A result of 5 closes the connection
            ' and abandons the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then frmMain.Close() : Exit Sub
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                ' Here the dialog appears only when a date is unset.
                If Sk_CallDateDialog(constring, 0) = 5 Then frmMain.Close() : Exit Sub
            End If
        End If

        SyDt = Format(cdt1, "MM/dd/yyyy")
        EyDt = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then Exit Sub
        If Not IsDate(cdt2) Then Exit Sub

        ' UNION, not UNION ALL, collapses the one 'BLANK', 0 row per district into a single entry.
        ' That entry appears only if the district table has at least one row.
        sSqlhqtr = "select districtname,districtno from (SELECT 'BLANK' AS districtname,0 as districtno from district union select districtname,districtno from district) order by districtname "
        HqtrColW = "HQTR NAME,CODE"
        CmpyColW = "COMPANY NAME,CODE"
        ' Company choices are the parties with accounttype 2, listed by name.
        sSql = "SELECT party.pname, party.pcode from party where accounttype=2 order by pname"
        ' The third grid offers the SALE and TOUT source choices, which are read back below as its
        ' rows 1 and 2.
        GrdTitle2 = "|SL|SALE,TOUT"
        GrdTitle3 = ""
        ' The choices are read back from the grids of SK_FrmCusparty after this call returns.
        Call SK_LoadCusparty(sSqlhqtr, 0, HqtrColW, "3600", "0", 1, frmMain, 0, "", "", sSql, 0, CmpyColW, "3600", "0", 1, frmMain, GrdTitle2, 1, GrdTitle3, "3600", "0", 1, frmMain, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        Dim HqtrCode As String, CompCode As String, RmvFrmCustCode As Integer

        ' A rejected selection only closes the connection; nothing is prepared or shown.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            If frmMain.State = ADODB.ObjectStateEnum.adStateOpen Then frmMain.Close()
        Else
            ' A grid holding only its first row has no districts to choose from.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then frmMain.Close() : Exit Sub
            HqtrCode = ""
            CompCode = ""
            RmvFrmCustCode = 1
            ' A value of 1 in column 1 marks a ticked row, and column 3 holds its code, so ticked
            ' codes 4 and 9 give "4,9".
            For icnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icnt, 1)) = 1 Then
                    If HqtrCode = "" Then
                        HqtrCode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icnt, 3)
                    Else
                        HqtrCode = HqtrCode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icnt, 3)
                    End If
                    iHqtr = 1
                End If
            Next
            ' When nothing is ticked, every listed district is used, including the BLANK entry.
            If iHqtr = 0 Then
                For icnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If HqtrCode = "" Then
                        HqtrCode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icnt, 3)
                    Else
                        HqtrCode = HqtrCode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(icnt, 3)
                    End If
                Next
            End If

            ' The flag is reset so it can track ticks in the company grid.
            iHqtr = 0
            If HqtrCode = "" Then frmMain.Close() : Exit Sub

            For icnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icnt, 1)) = 1 Then
                    If CompCode = "" Then
                        CompCode = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icnt, 3)
                    Else
                        CompCode = CompCode & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icnt, 3)
                    End If
                    iHqtr = 1
                    ' h_bln records whether companies were ticked explicitly rather than defaulted
                    ' to all of them.
                    h_bln = True
                End If
            Next
            If iHqtr = 0 Then
                For icnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If CompCode = "" Then
                        CompCode = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icnt, 3)
                    Else
                        CompCode = CompCode & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(icnt, 3)
                    End If
                Next
            End If
            If CompCode = "" Then frmMain.Close() : Exit Sub

            ' Ticking only row 1 gives 1, only row 2 gives 2, and both or neither give 3. This is
            ' the same 1/2/other coding that AS_GetResult_291111 uses for DataFrom.
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 0 Then
                RmvFrmCustCode = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                RmvFrmCustCode = 2
            Else
                RmvFrmCustCode = 3
            End If
            ' The form and this connection are closed before the report routine runs; that routine
            ' is given constring rather than this connection.
            SK_FrmCusparty.Close()
            If frmMain.State = ADODB.ObjectStateEnum.adStateOpen Then frmMain.Close()
            AS_PrepairReport_291111_g170318(myform, constring, cdt1, cdt2, SyDt, EyDt, CompCode, HqtrCode, RmvFrmCustCode, h_bln, LoginOperator)
            myform.Show()
        End If
    End Sub

End Class
