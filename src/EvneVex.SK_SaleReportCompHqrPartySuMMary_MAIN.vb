' Runs the headquarters and party-wise sale report. It settles the report period, then shows a
' selection form listing companies, headquarters districts and invoice types. It turns the user's
' ticks into comma-separated lists and a mode number, and passes them to
' SK_SaleReportCompHqrPartySuMMary. Each run is also stored as a row in the caller's DispRecord
' array, and the function returns retval11 holding the new stack index and that array. A cancelled
' dialog, a reject tick or an empty list closes the connection and ends the run early.
Imports System.Data.OleDb
Imports EvneVex.Sk_Modreportfinal
Partial Public Class EvneVex

    Function SK_SaleReportCompHqrPartySuMMary_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)


        ' Every runtime error is skipped and execution continues with the next line, so a failed
        ' open or query does not stop the function; later steps run with whatever values are left.
        On Error Resume Next
        Dim RetVal1, constr1, constr2, constr3, constr4, constr5, constr6 As String
        Dim errlog As New clsPmsErrorLog
        Dim conn_Common As New ADODB.Connection
        conn_Common.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        Dim AppYearFrom, tr2, tr3, tr4, tr5, tr6, tr7, tr8, tr9, tr10, tr11, tr12, tr13, tr14, tr15, tr16, tr17, tr18, tr19 As String
        Dim bl10, bl11, bl12 As Boolean
        Dim CoRange, HqRange As Integer
        Dim covalue, Hqvalue, jValue As Object
        Dim CompHqr, NoParty, YesParty As Integer
        Dim CompHqr1, NoParty1, YesParty1 As String
        Dim NewDisp1, DispValue1, DispValue2, DispValue3, DispValue4 As String
        Dim FrmLog, DateDisp1, DateDisp2 As String
        Dim cmdate1, cmdate2 As Date
        Dim Rs11 As ADODB.Recordset
        CompHqr1 = ""
        NoParty1 = ""
        YesParty1 = ""
        DispValue4 = ""

        ' The period is held in cdt1 and cdt2 rather than in locals, and these are the values the
        ' report call and the history row receive.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Rs11 = New ADODB.Recordset
            constr1 = "SELECT yearfrom, yearto,prefix From company"
            Rs11.Open(constr1, conn_Common, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' An unset Date equals CDate of midnight, so a missing start or end falls back to the
            ' company's yearfrom and yearto; AppYearFrom is filled only on this path and stays
            ' empty otherwise.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = Rs11.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = Rs11.Fields("yearto").Value
                cdt1.AddDays(1)
                AppYearFrom = Rs11.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Rs11.Close()
            ' In this branch the date dialog is always shown; a return of 5 closes the connection
            ' and leaves the function without a return value, so the caller gets Nothing.
            If (SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5) Then
                conn_Common.Close()
                Exit Function
            End If
        Else
            ' When the caller supplies the report dates, the dialog is shown only if either date
            ' is unset.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If (SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5) Then
                    conn_Common.Close()
                    Exit Function
                End If
            End If
        End If
        ' The display strings put the month first, so a period starting on the fifth day of the
        ' third month shows as 03/05 followed by the year.
        DateDisp1 = Format(cdt1, "MM/dd/yyyy")
        DateDisp2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' Each list on the selection form gets a query plus header, width and third strings whose
        ' comma-separated entries line up by position, for example two headers, two widths and two
        ' flags for the company list.
        constr2 = "|SL|SALE, TRANSFEROUT"
        constr3 = "SELECT TYPE"
        constr4 = "2000"
        constr5 = "1"
        constr6 = "Select Distinct Party.Pname As Company,PARTY.PCODE From Product INNER JOIN Party On Product.Company = Party.Pcode Order By Party.Pname"
        tr10 = "COMPANY NAME, PCODE"
        tr11 = "4000,2000"
        tr12 = "1,1"
        constr1 = "SELECT district.districtname,district.districtno FROM district ORDER BY districtname"
        tr16 = "HQtr NAME, HQtr No"
        tr17 = "3000,2000"
        tr18 = "1,1"
        tr19 = "Select Invoice Type Company HQtr Wise Report"
        ' SK_LoadCusparty fills SK_FrmCusparty, and the grids of that form are read below after
        ' the call returns.
        Call SK_LoadCusparty(constr6, 0, tr10, tr11, tr12, 1, conn_Common, 0, "", "", constr1, 0, tr16, tr17, tr18, 1, conn_Common, constr2, 1, constr3, constr4, constr5, 1, conn_Common, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, tr19, "", "", False)
        ' A ticked reject box ends the run with no report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            conn_Common.Close()
            Exit Function
        End If
        CoRange = 0
        ' Rows = 1 leaves only the header row, so there is nothing to select and the run ends.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            conn_Common.Close()
            Exit Function
        End If
        ' Column 1 holds 1 for a ticked row, and column 3 of each ticked row is joined with commas
        ' into CompHqr1.
        For covalue = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(covalue, 1) = 1 Then
                If CompHqr1 = "" Then
                    CompHqr1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(covalue, 3)
                Else
                    CompHqr1 = CompHqr1 + "," + SK_FrmCusparty.MSHFlexGrid1.TextMatrix(covalue, 3)
                End If
                YesParty = YesParty + 1
                CoRange = CoRange + 1
            End If
        Next covalue
        ' No ticks means every row is taken; with two data rows holding A and B and neither
        ' ticked, CompHqr1 becomes A,B.
        If CoRange = 0 Then
            For covalue = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If CompHqr1 = "" Then
                    CompHqr1 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(covalue, 3)
                Else
                    CompHqr1 = CompHqr1 + "," + SK_FrmCusparty.MSHFlexGrid1.TextMatrix(covalue, 3)
                End If
                YesParty = YesParty + 1
            Next covalue
        End If
        CoRange = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            conn_Common.Close()
            Exit Function
        End If
        ' The headquarters grid is read the same way into NoParty1, including the take-all
        ' fallback when nothing is ticked.
        For covalue = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(covalue, 1) = 1 Then
                If NoParty1 = "" Then
                    NoParty1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(covalue, 3)
                Else
                    NoParty1 = NoParty1 + "," + SK_FrmCusparty.MSHFlexGrid2.TextMatrix(covalue, 3)
                End If
                YesParty = YesParty + 1
                CoRange = CoRange + 1
            End If
        Next covalue
        If CoRange = 0 Then
            For covalue = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If NoParty1 = "" Then
                    NoParty1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(covalue, 3)
                Else
                    NoParty1 = NoParty1 + "," + SK_FrmCusparty.MSHFlexGrid2.TextMatrix(covalue, 3)
                End If
                YesParty = YesParty + 1
            Next covalue
        End If
        ' And binds tighter than Or, so rows 1 and 2 both ticked or both unticked give mode 3,
        ' only row 1 ticked gives 1, and only row 2 ticked gives 2.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 0 Then
            CompHqr = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                CompHqr = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                    CompHqr = 2
                End If
            End If
        End If
        SK_FrmCusparty.Close()
        ' DispStack is passed by value, so the new index reaches the caller only through retval11;
        ' DispRecord is an array, so the row written here is seen by the caller directly.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "HQtr/Party Wise Sale Report" + "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = DateDisp1
        DispRecord(DispStack, 4) = DateDisp2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CompHqr1
        DispRecord(DispStack, 8) = NoParty1
        DispRecord(DispStack, 9) = CStr(CompHqr)
        DispRecord(DispStack, 10) = AppYearFrom
        ' The report receives the same dates, lists, mode and year start that were just stored in
        ' the history row.
        SK_SaleReportCompHqrPartySuMMary(myform, constring, DateDisp1, DateDisp2, cdt1, cdt2, CompHqr1, NoParty1, CompHqr, AppYearFrom, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' retval11 is not a local, so it is cleared before the stack index goes under key 1 and
        ' the record array under key 2.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        conn_Common.Close()


        Return retval11
    End Function

End Class
