' Builds a salesman-wise sales report over a date range, for a chosen invoice type and set of
' companies, and records the run on a caller-supplied display stack. It fixes the dates from the
' parameters, the company year or a date dialog, then opens the SK_FrmCusparty selection form and
' turns its two grids into an invoice-type code and a comma list of company codes. These values go
' to SalesManProdCompReport. They are also pushed as one row of DispRecord, and the function
' returns them in retval11. The class fields cdt1, cdt2 and retval11 carry state between these
' steps.
Imports System.Collections.Specialized

Partial Public Class EvneVex
    Public Function SalesManProdCompReport_MAIN(ByVal myform As Object, ByVal constring As Object, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)
        ' Any failing statement is skipped and execution goes on, so a failed query or grid read
        ' leaves the earlier value in place.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim GaltaTroNetDatabase As New ADODB.Connection
        GaltaTroNetDatabase.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        Dim aa As String
        Dim xa As Integer = 0
        Dim xb As Integer = 0
        Dim xc As Integer = 0
        Dim xd As Integer = 0
        Dim cc As String = ""
        Dim dd As String = ""
        Dim ee As String
        Dim ff As String
        Dim gg, hh, ii, jj, kk, ll, mm, nn, oo, pp As String
        Dim CompFrom, CompAll As String
        Dim chk As Integer
        Dim Cprefix As Date

        cc = ""
        dd = ""
        chk = 0
        ' cdt1 and cdt2 are class-level fields and are shared with the rest of the class.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then

            Dim rsdate As New ADODB.Recordset
            ee = "SELECT yearfrom, yearto,prefix From company"
            rsdate.Open(ee, GaltaTroNetDatabase, ADODB.CursorTypeEnum.adOpenStatic)
            ' A missing or time-only date (midnight with no day) makes the company table's
            ' yearfrom and yearto become the range.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsdate.fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsdate.fields("yearto").Value
                cdt1.AddDays(1)
                ' Cprefix is set only on this path. In every other case it keeps the default Date
                ' value when it is passed on and stored.
                Cprefix = rsdate.fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsdate.close()
            ' A dialog result of 5 ends the report without output. In the universal-date branch,
            ' the dialog is shown only when the dates are unusable.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                GaltaTroNetDatabase.Close()
                Exit Function
            End If
        Else

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    GaltaTroNetDatabase.Close()
                    Exit Function
                End If
            End If
        End If


        ' The dates are read after the dialog call, so any change it makes to cdt1 or cdt2 reaches
        ' the report.
        gg = Format(cdt1, "MM/dd/yyyy")
        hh = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        kk = "|SL|SALE, TRANSFEROUT"
        ll = "Select type"
        mm = "2000"
        nn = "1"
        oo = "Select Distinct Party.Pname As Company,PARTY.PCODE From party where accounttype=2 Order By Party.Pname"
        pp = "Select Company, PARTY"
        CompFrom = "4000,2000"
        CompAll = "1,1"
        aa = "Select Invoice Type / Company Wise Report "
        ' Shows the selection form with the SL row for sale and transfer-out, plus companies from
        ' party rows with accounttype 2.
        Sk_LoadCusparty(kk, 1, ll, mm, nn, 1, GaltaTroNetDatabase, 0, "", "", oo, 0, pp, CompFrom, oo, 1, GaltaTroNetDatabase, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, aa, "", "", False)

        ''----------- When reJect Checkbox Is Checked in SK_CustParty Form 
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else

            ' Checking both type rows, or neither, gives xa=3. For example, row 1 = 1 and row 2 =
            ' 0 gives xa=1.
            If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
                xa = 3
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    xa = 1
                ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    xa = 2
                End If
            End If


            xd = 0
            ' A grid with only its header row has no companies, so the function exits and returns
            ' nothing.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then GaltaTroNetDatabase.Close() : Exit Function
            ' Checked rows at 2 and 4 holding P01 and P07 give cc = "P01,P07".
            For xc = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(xc, 1) = 1 Then
                    If cc = "" Then
                        cc = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(xc, 3)
                    Else
                        cc = cc & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(xc, 3)
                    End If
                    xb = xb + 1
                    xd = xd + 1
                End If
            Next
            ' When no row is checked, every company code is used instead.
            If xd = 0 Then
                For xc = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                    If cc = "" Then
                        cc = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(xc, 3)
                    Else
                        cc = cc & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(xc, 3)
                    End If
                    xb = xb + 1
                Next
            End If

            SK_FrmCusparty.Close()

            ' The run is pushed one slot above the incoming DispStack, with values in columns 0 to
            ' 9.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Sales Man Wise All SalesMan|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = gg
            DispRecord(DispStack, 4) = hh
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(xa)
            DispRecord(DispStack, 8) = cc
            DispRecord(DispStack, 9) = CStr(Cprefix)

            'Call Main Report Procedure...
            SalesManProdCompReport(myform, constring, gg, hh, cdt1, cdt2, xa, cc, Cprefix, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
            ' The caller gets the new stack height under key "1" and the record array under key
            ' "2".
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            GaltaTroNetDatabase.Close()
            Return retval11

        End If
        ' If the reject checkbox was checked, the connection is closed and no report is produced.
        GaltaTroNetDatabase.Close()
    End Function
End Class
