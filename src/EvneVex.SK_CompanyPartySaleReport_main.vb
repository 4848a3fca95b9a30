' Builds a party-wise company sale report by settling a date range, letting the user choose
' invoice types, parties and companies, and then handing those choices to
' SK_CompanyPartySaleReport. The range comes from the caller, or from the company's
' yearfrom/yearto when the given dates are unset, and Sk_CallDateDialog can cancel it.
' Sk_LoadCusparty fills SK_FrmCusparty's three grids from the queries built here. The ticked rows
' are then read back into a type code and two comma-separated code lists. A row describing the run
' is pushed onto DispRecord, and the stack pointer and array are returned through retval11.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex
    Public Function SK_CompanyPartySaleReport_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' From here on, any runtime error silently moves on to the next statement, so a failed
        ' query or missing control does not stop the report.
        On Error Resume Next
        Dim lp As Object
        Dim conn As New clsPmsErrorLog
        Dim cn As ADODB.Connection, SQL As String
        cn = New ADODB.Connection
        ' Every exit below closes this connection before leaving: date-dialog cancel, reject,
        ' empty grids and the normal end.
        cn.Open(constring, "", "", -1)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.label3.text = "" : myform.text = ""
        cdt1 = cddt1 : cdt2 = cddt2

        Dim tcImp As String, tcToDate As String
        Dim dtbrs As Date

        If UseReportDateUniv = False Then
            Dim rsDates As ADODB.Recordset
            rsDates = New ADODB.Recordset
            SQL = "SELECT yearfrom, yearto,prefix From company"
            rsDates.Open(SQL, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)

            ' An unassigned Date equals midnight of the earliest date, so comparing with "12:00:00
            ' AM" treats such a value as not given and falls back to the company's financial year.
            If (Not IsDate(cdt1) Or cdt1 = "12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = rsDates.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsDates.Fields("yearto").Value
                cdt1.AddDays(+1)

                ' dtbrs is set only on this path; every other path passes its default value on to
                ' the report.
                dtbrs = CDate(rsDates.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If

            rsDates.Close()
            ' A return value of 5 from the date dialog ends the function without a report.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            If (Not IsDate(cdt1) Or cdt1 = "12:00:00 AM") Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If

        ' Month-first text is used because the dates are embedded between # delimiters in the SQL
        ' below.
        tcImp = Format(cdt1, "MM/dd/yyyy") : tcToDate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1 : cddt2 = cdt2


        Dim ssql1 As String, ssql2 As String, tcFrom As String

        Dim Combo1 As String, TempTableCompany As String, combo2 As String, combo3 As String

        Dim TcRestCols As String, tcFSize As String, tcColWidth As String
        Dim TcColName1 As String
        Dim str1 As String
        Dim tncount1 As Integer
        Dim tcColhead As String

        Combo1 = "|SL|SALE, TRANSFEROUT"
        combo2 = "Select type"
        combo3 = "2000"
        TempTableCompany = "1"

        ' The UNION lists every party that has a sale or transfer-out invoice within the range,
        ' once, sorted by name; ssql2 and tcFSize define its displayed columns.
        ssql1 = "SELECT Distinct Party.pname As Party, party.pcode as pcode " &
           "FROM sale INNER JOIN party ON Sale.Pcode = party.pcode " &
           "Where Sale.Invdate Between #" & tcImp & "# And #" & tcToDate & "# " &
           "UNION " &
           "SELECT Distinct Party.pname As Party, party.pcode as pcode " &
           "FROM Transferout INNER JOIN party ON Transferout.Pcode = party.pcode " &
           "Where Transferout.Invdate Between #" & tcImp & "# And #" & tcToDate & "# Order By Party"
        ssql2 = "SELECT PARTY,PCODE"
        tcFSize = "4000,2000"
        tcColWidth = "1,1"
        ' Lists every party that appears as a Product.Company, which feeds the company grid
        ' independently of the date range.
        tcFrom = "SELECT Distinct Party.pname As Company,PARTY.PCODE FROM Product INNER JOIN Party On Product.Company = Party.Pcode Order By Party.pname"
        TcRestCols = "SELECT COMPANY, PCODE"
        TcColName1 = "3000,2000"
        TempTableCompany = "1,1"
        str1 = "Select Invoice Type Party / Company Wise"

        ' Shows the selection form; its grids and reject checkbox are read directly afterwards, so
        ' this call must finish before them.
        Call Sk_LoadCusparty(Combo1, 1, combo2, combo3, TempTableCompany, 1, cn, False, "", "", ssql1, False, ssql2, tcFSize, tcColWidth, 1, cn, tcFrom, False, TcRestCols, TcColName1, tcColhead, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, str1, "", "", False)

        ' A ticked reject box means the user cancelled, so no report is run.
        If SK_FrmCusparty.cbCheckReject.Checked <> False Then
            cn.Close()
            Exit Function
        Else

            Dim Result As Integer
            ' Column 1 of the first two type rows holds 1 when ticked. Both ticked or neither
            ' gives 3, only row 1 gives 1, and only row 2 gives 2. Any other values in these cells
            ' match none of the branches, so Result stays 0.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
                Result = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                Result = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                Result = 2
            End If

            Dim rslp1 As Integer, s_partype As String
            rslp1 = 0
            ' A grid holding only its header row has no parties, so the report is abandoned.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then cn.Close() : Exit Function
            ' Collects column 3 codes of ticked rows in grid order, e.g. ticked rows with codes A
            ' and C give "A,C".
            For lp = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(lp, 1) = 1 Then
                    If s_partype = "" Then
                        s_partype = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(lp, 3)
                    Else
                        s_partype = s_partype & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(lp, 3)
                    End If
                    tncount1 = tncount1 + 1
                    rslp1 = rslp1 + 1
                End If
            Next
            ' With nothing ticked, every party is included rather than none.
            If rslp1 = 0 Then
                For lp = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If s_partype = "" Then
                        s_partype = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(lp, 3)
                    Else
                        s_partype = s_partype & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(lp, 3)
                    End If
                    tncount1 = tncount1 + 1
                Next
            End If


            Dim rslp As Integer, s_company As String
            rslp = 0
            ' The same header-only exit and tick-or-all rule applies to the company grid.
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then cn.Close() : Exit Function
            For lp = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(lp, 1) = 1 Then
                    If s_company = "" Then
                        s_company = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(lp, 3)
                    Else
                        s_company = s_company & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(lp, 3)
                    End If
                    tncount1 = tncount1 + 1
                    rslp = rslp + 1
                End If
            Next
            If rslp = 0 Then
                For lp = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If s_company = "" Then
                        s_company = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(lp, 3)
                    Else
                        s_company = s_company & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(lp, 3)
                    End If
                    tncount1 = tncount1 + 1
                Next
            End If

            ' Each DispRecord row stores a title tag plus every argument needed to run this report
            ' again, in slots 0 to 10.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Party Wise Company Sale Report|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = tcImp
            DispRecord(DispStack, 4) = tcToDate
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(Result)
            DispRecord(DispStack, 8) = s_partype
            DispRecord(DispStack, 9) = s_company
            DispRecord(DispStack, 10) = CStr(dtbrs)

            ' The report is produced from the dates, type code and code lists gathered above.
            Call SK_CompanyPartySaleReport(myform, constring, tcImp, tcToDate, cdt1, cdt2, Result, s_partype, s_company, dtbrs, LoginOperator, RptMenuPath, RptLegend, letterformat)

            ' retval11 is reused across calls, so it is cleared before the stack pointer and
            ' record array are added under keys "1" and "2".
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            cn.Close()
            Return retval11
        End If

    End Function

End Class
