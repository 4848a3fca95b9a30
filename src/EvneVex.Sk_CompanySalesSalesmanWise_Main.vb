' Sets up and launches a salesman-wise, company-wise sales report. It opens an ADO connection,
' clears the host form's grid and caption, settles the report period from the passed dates, the
' company year or a date dialog, then shows a selection form. The ticked rows of that form's grids
' become quoted, comma-separated SQL lists, which are recorded as a new display-stack entry and
' passed to Sk_CompanySalesSalesmanWise. The updated stack depth and array are handed back to the
' caller in retval11.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex

    Public Function Sk_CompanySalesSalesmanWise_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, _
                                 Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' Any runtime error, such as a failed connection or a missing field, skips to the next
        ' statement instead of stopping the method.
        On Error Resume Next
        Dim i As Object
        Dim Msg As New clsPmsErrorLog

        Dim conn As Connection

        conn = New Connection

        conn.Open(constring)

        myform.mshflexgrid1.rows = 0

        myform.mshflexgrid1.cols = 0
        myform.label3.Text = ""
        myform.text = ""

        '- Get Report Date As per requirement
        cdt1 = cddt1
        cdt2 = cddt2
        If Not UseReportDateUniv Then
            Dim rs As Recordset
            Dim sql As String
            rs = New Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sql, conn, CursorTypeEnum.adOpenStatic)
            ' A date that is not a date, or that shows as midnight of the default date, counts as
            ' unset, so the company's yearfrom and yearto are used instead.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim dt As Date
                dt = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            '- Call Date Dialog
            If Sk_CallDateDialog(constring, 0) = 5 Then
                conn.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    conn.Close()
                    Exit Function
                End If
            End If
        End If

        Dim dt1, dt2 As String
        ' Dates are turned into month/day/year text for use in the report's SQL.
        dt1 = Format(cdt1, "MM/dd/yyyy")
        dt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        '- Load CusParty From
        Dim Sk_accgrpstr1, sk_accountstr, Sk_accountstr1, sk_companystr1, Sk_HqtrStr As String
        Sk_accgrpstr1 = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
        sk_accountstr = "SELECT"

        Sk_accountstr1 = "Select Party.Pname From Party Where Party.accounttype = (30) Order By Party.Pname"

        Dim sk_salesmanstr1, Sk_DistrictStr, sk_companystr As String
        sk_salesmanstr1 = "SALESMAN"

        sk_companystr1 = "Select distinct Party.Pname From Product INNER JOIN Party On Product.Company = Party.pcode Order By Party.Pname"
        sk_companystr = "COMPANY"

        Sk_DistrictStr = "HQtr"
        Sk_HqtrStr = "Select district.districtname From district Order By district.districtname"

        Dim PhName As String
        PhName = "Select Invoice Type/SalesMan/Company/HQtr"
        ' Builds the selection form with an invoice-type list of two entries, accounts of type 30,
        ' salesmen, companies that appear on products, and HQtr districts, each with its caption.
        Call Sk_LoadCusparty(Sk_accgrpstr1, 1, sk_accountstr, "3000", "1", 1, conn, 0, "", "", Sk_accountstr1, _
                             0, sk_salesmanstr1, "3500", "1", 1, conn, sk_companystr1, 0, sk_companystr, "3500", "1", 1, conn, Sk_HqtrStr, 0, Sk_DistrictStr, "3500", "1", 1, conn, "", 0, 0, 0, 0, 0, 0, 0, _
                             False, PhName, "", "", False)

        ' Stops when the form was rejected, or when the first or second grid holds only its header
        ' row and so has nothing to choose.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            conn.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            conn.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            conn.Close()
            Exit Function
        End If

        Dim rpttype As Integer

        ' The two invoice-type rows pick the report type: only row 1 ticked gives 1, only row 2
        ' gives 2, and both or neither give 3.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                rpttype = 3
            Else
                rpttype = 1
            End If
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                rpttype = 2
            Else
                rpttype = 3
            End If
        End If
        Dim flg2 As Integer
        Dim acccod, SrNo, SalesmanCode As String
        'Get Selected Accounts
        flg2 = 0
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                flg2 = 5
                Exit For
            End If
        Next i
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If flg2 = 0 Or SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then

                If acccod = "" Then
                    ' Single quotes are doubled so a name stays inside its SQL literal: O'Neil
                    ' becomes 'O''Neil', and later names are appended as ,'name'.
                    acccod = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    acccod = acccod & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                End If

            End If
        Next i
        'Get Selected Cus
        For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1

            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1) = 1 Then
                If SrNo = "" Then
                    SrNo = "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    SrNo = SrNo & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2), "'", "''") & "'"
                End If
            End If
        Next i
        'Get Slm 
        For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1

            If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 1) = 1 Then
                If SalesmanCode = "" Then
                    SalesmanCode = "'" & Replace(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 2), "'", "''") & "'"
                Else
                    SalesmanCode = SalesmanCode & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(i, 2), "'", "''") & "'"
                End If
            End If
        Next i

        ' Closed only after all grids have been read, since the values come from the form's grids.
        SK_FrmCusparty.Close()

        ' Each report pushes one slot: 0 holds title, module and a count of 9, then form,
        ' connection string, report type, the three lists, formatted dates and the plain dates as
        ' text.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "SALES MAN WISE COMPANY WISE SALE" + "|" + "PMS" + "|" & 9
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(rpttype)
        DispRecord(DispStack, 4) = acccod
        DispRecord(DispStack, 5) = SalesmanCode
        DispRecord(DispStack, 6) = SrNo
        DispRecord(DispStack, 7) = dt1
        DispRecord(DispStack, 8) = dt2
        DispRecord(DispStack, 9) = CStr(cdt1)
        DispRecord(DispStack, 10) = CStr(cdt2)

        Call Sk_CompanySalesSalesmanWise(myform, constring, rpttype, acccod, SalesmanCode, SrNo, dt1, dt2, cdt1, cdt2, LoginOperator, RptMenuPath, RptLegend)
        ' DispStack and DispRecord are passed ByVal, so the caller gets the new depth under key
        ' "1" and the array under key "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        ' The report call receives the connection string rather than this connection, so it is
        ' closed here.
        conn.Close()
        Return retval11
    End Function

End Class
