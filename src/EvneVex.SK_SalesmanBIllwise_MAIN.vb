' Runs a salesman and district bill report. It settles a date range, opens a selection form for
' invoice type, salesman and district, and turns the form's ticked rows into comma-separated code
' lists. Those lists go to SK_SalesmanBIllwise, which works on myform. The range is kept in the
' class fields cdt1 and cdt2. The report's parameters are written into DispRecord, and the raised
' stack index and the array come back through the shared collection retval11.
Partial Public Class EvneVex
    Public Function SK_SalesmanBIllwise_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        On Error Resume Next
        Dim cspd1 As Date

        Dim clspms As New clsPmsErrorLog
        Dim pcn As New ADODB.Connection
        pcn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.Label3.Text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rsmax As New ADODB.Recordset
            Dim SqlStr As String
            SqlStr = "SELECT yearfrom, yearto,prefix From company"
            rsmax.Open(SqlStr, pcn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A date that fails IsDate or equals midnight of the default Date counts as unset. If
            ' either end is unset, both ends are taken from the company row's yearfrom and yearto.
            If (IsDate(cdt1) = False) Or (cdt1 = "12:00:00 AM") Or ((IsDate(cdt2) = False) Or (cdt2 = "12:00:00 AM")) Then
                cdt1 = rsmax.Fields.Item("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsmax.Fields.Item("yearto").Value
                cdt1.AddDays(1)
                cspd1 = rsmax.Fields.Item("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsmax.Close()
            ' A return of 5 from the date dialog closes the connection and ends the function with
            ' no result.
            If Sk_CallDateDialog(constring) = 5 Then pcn.Close() : Exit Function
        Else
            ' With UseReportDateUniv set, the company year is never read, and the dialog appears
            ' only when a passed date is unset.
            If (IsDate(cdt1) = False) Or (cdt1 = "12:00:00 AM") Or ((IsDate(cdt2) = False) Or (cdt2 = "12:00:00 AM")) Then
                If Sk_CallDateDialog(constring) = 5 Then pcn.Close() : Exit Function
            End If
        End If

        Dim cs, cs1 As String
        Dim company As Integer
        ' Both ends are formatted month first, day second, then the four-digit year. These strings
        ' go to the report and to DispRecord.
        cs = Format(cdt1, "MM/dd/yyyy") : cs1 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        Dim csvouchertypes As String

        csvouchertypes = ""
        csvouchertypes = "|SL|SALE, TRANSFEROUT"

        Dim csDist_titlename, csDist_tablename, csDist_fieldname, csDist_wherestr, csDist_whereval As String
        Dim csSalesman_titlename, csSalesman_fieldname, csSalesman_wherestr, csSalesman_whereval As String
        Dim csround As String

        csDist_titlename = "SELECT DISTRICT.DISTRICTNAME, DISTRICT.DISTRICTNO FROM DISTRICT ORDER BY DISTRICTNAME"
        csDist_tablename = "Select DISTRICT NAME, DISTRICTNO "
        csDist_fieldname = "3000,1500"
        csDist_wherestr = "1,1"


        csSalesman_titlename = "Select Distinct Party.Pname As Salesman,PARTY.PCODE From Sale INNER Join Party On Sale.Salespersonno = Party.Pcode UNION Select Distinct Party.Pname As Salesman,PARTY.PCODE From Transferout INNER Join Party On Transferout.Salespersonno = Party.Pcode Order By Salesman"
        csSalesman_fieldname = "3500,1500"
        csSalesman_wherestr = "1,1"
        csSalesman_whereval = "SALES MAN,PCODE"


        ' Passes the type list, then the salesman query drawn from both Sale and Transferout with
        ' its titles and widths, then the district query. The selection form is read afterwards
        ' through its three grids.
        Call Sk_LoadCusparty(csvouchertypes, 1, "Select Type", "2000", "1", 1, pcn, 0, "", "", csSalesman_titlename, 0, csSalesman_whereval, csSalesman_fieldname, csSalesman_wherestr, 1, pcn, csDist_titlename, 0, csDist_tablename, csDist_fieldname, csDist_wherestr, 1, pcn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type / SalesMan / District")

        ' A ticked reject box ends the function here with no result.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Exit Function
        End If

        Dim ctr As Integer
        Dim cntr As Integer
        Dim csvouchernos As String
        ' Column 1 of grid rows 1 and 2 holds flags. Only row 1 ticked gives company 1, only row 2
        ' ticked gives 2, and both or neither give 3.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            company = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            company = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            company = 2
        End If

        Dim vouchertype As String
        Dim chk As Integer = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            Exit Function
        End If
        ' Ticked rows have their column 3 codes joined with commas. Flags 1,0,1 over codes
        ' 10,20,30 give "10,30".
        For ctr = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ctr, 1) = 1 Then
                If csvouchernos = "" Then
                    csvouchernos = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ctr, 3)
                Else
                    csvouchernos = csvouchernos & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ctr, 3)
                End If
                cntr = cntr + 1
                chk = chk + 1
            End If

        Next

        ' When no row is ticked, every row is taken, so the same grid gives "10,20,30".
        If chk = 0 Then
            For ctr = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If csvouchernos = "" Then
                    csvouchernos = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ctr, 3)
                Else
                    csvouchernos = csvouchernos & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(ctr, 3)
                End If
                cntr = cntr + 1
            Next
        End If

        vouchertype = csvouchernos
        If csvouchernos = "" Then
            Exit Function
        End If

        chk = 0
        ' The third grid goes through the same tick-or-all rule into csround. A grid with only its
        ' header row ends the function.
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            Exit Function
        End If

        For ctr = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(ctr, 1) = 1 Then
                If csround = "" Then
                    csround = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(ctr, 3)
                Else
                    csround = csround & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(ctr, 3)
                End If
                cntr = cntr + 1
                chk = chk + 1
            End If

        Next
        If chk = 0 Then
            For ctr = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If csround = "" Then
                    csround = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(ctr, 3)
                Else
                    csround = csround & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(ctr, 3)
                End If
                cntr = cntr + 1
            Next
        End If

        SK_FrmCusparty.Close()

        ' DispStack is raised before use, so the row written is one past the index passed in.
        ' Column 0 holds the title, and columns 1 to 9 hold the report's first nine arguments,
        ' with the dates and company as strings.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SALES MAN /ROUTE WISE BILL REPORT|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cs
        DispRecord(DispStack, 4) = cs1
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(company)
        DispRecord(DispStack, 8) = vouchertype
        DispRecord(DispStack, 9) = csround

        Call SK_SalesmanBIllwise(myform, constring, cs, cs1, cdt1, cdt2, company, vouchertype, csround, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' retval11 is cleared first, so it holds only the two items added here, keyed "1" and "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        pcn.Close()
        Return retval11
    End Function

End Class
