' Runs a salesman-wise ledger report. It settles the report period, lets the user pick salesmen
' from party accounts of type 30, records the run's parameters on the caller's display stack and
' hands the work to NK_SALESMANLEDGER. The period comes from the arguments, from the company year
' or from Sk_CallDateDialog, and is held in cdt1 and cdt2 before the picker is shown. Every early
' exit returns Nothing, and only a completed run returns retval11.
Imports ADODB
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports EvneVex.SK_modCusparty
Imports EvneVex.SK_ModGlobal
Partial Public Class EvneVex
    Public Function NK_SALESMANLEDGER_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As String, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With On Error Resume Next, any failing step, such as the connection open or a query, is
        ' skipped silently and later steps run on whatever state is left.
        On Error Resume Next
        Dim CMDBRELATION As String, CMDBCOLWIDTH1 As String, CMDBCOLNAME1 As String
        Dim CMDBCOLSTYLE1 As String, CMDBHEADING As String, cdtf As String
        Dim CMDBCOLDECIMAL As String, cdtt As String, CMDBCOLALIGN As String
        Dim ErrLog As New clsPmsErrorLog
        Dim ccon As New ADODB.Connection, retcol As Integer
        Dim cnt As Object, cnt1 As Long, i As Integer
        Dim RecCount As Integer, acnt As Object
        Dim LedgerName As String, Accountname As String
        Dim FLAG As Boolean
        ccon.Open(constring)
        ' The caller's grid is emptied to zero rows and columns before the report fills it.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        myform.Label3.Text = "" : myform.text = ""
        Dim cnt2 As Long
        cdt1 = cddt1
        cdt2 = cddt2

        Dim cmprs As ADODB.Recordset
        If UseReportDateUniv = False Then
            cmprs = New ADODB.Recordset
            Dim SelectCMPSTR As String
            Dim cyeardate1 As Date

            SelectCMPSTR = "SELECT yearfrom, yearto,prefix From company"
            cmprs.Open(SelectCMPSTR, ccon, CursorTypeEnum.adOpenStatic)

            ' An unset Date equals "12:00:00 AM", so a missing start or end date falls back to the
            ' company's yearfrom and yearto.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then

                cdt1 = cmprs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = cmprs.Fields("yearto").Value
                cdt1.AddDays(1)
                cyeardate1 = cmprs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            cmprs.Close()

            ' A dialog result of 5 closes the connection and ends the run without a report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                ccon.Close()
                Exit Function
            End If
        Else
            ' When the report date is in use, the dialog is shown only if either date is unset,
            ' and valid dates skip it.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    ccon.Close()
                    Exit Function
                End If

            End If
        End If


        Dim CHSTY As String, cedt1 As String, cedt2 As String
        ' These MM/dd/yyyy strings are passed to NK_SALESMANLEDGER and stored in record slots 4
        ' and 5.
        cedt1 = Format(cdt1, "MM/dd/yyyy")
        cedt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        CMDBRELATION = "SELECT party.pname,party.pcode FROM party WHERE party.accounttype=30 ORDER BY PNAME"
        CMDBCOLNAME1 = "SELECT SALESMAN, PCODE"
        CMDBCOLWIDTH1 = "3500,1500"
        CMDBCOLSTYLE1 = "1,1"

        CMDBHEADING = "Select SalesMan Wise Report"
        Call Sk_LoadCusparty(CMDBRELATION, 0, CMDBCOLNAME1, CMDBCOLWIDTH1, CMDBCOLSTYLE1, 1, ccon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, CMDBHEADING, "", "", False)
        Dim rcnt As Integer, cnt3
        Dim csalesmancode As String

        ' A checked reject box on the picker ends the run before anything is pushed onto the
        ' display stack.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            ccon.Close()
            Exit Function
        Else
            rcnt = 0
            i = 0
            ' Only row 0 exists when no salesman parties were loaded, because data rows start at
            ' 1.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                ccon.Close()
                Exit Function
            End If
            ' A row counts as chosen when column 1 holds 1, and its code is taken from column 3.
            ' For example, chosen rows with codes A1 and B7 give "A1,B7".
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 1) = 1 Then
                    If csalesmancode = "" Then
                        csalesmancode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                    Else
                        csalesmancode = csalesmancode & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                    End If
                    rcnt = rcnt + 1
                    i = i + 1
                End If
            Next
            ' When no row was chosen, every listed salesman code is joined instead, so an empty
            ' choice means all salesmen.
            If i = 0 Then
                For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If csalesmancode = "" Then
                        csalesmancode = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                    Else
                        csalesmancode = csalesmancode & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                    End If
                    rcnt = rcnt + 1
                Next
            End If
            If csalesmancode = "" Then
                ccon.Close()
                Exit Function

            End If
            ' DispStack is passed ByVal, so the raised index reaches the caller only through the
            ' returned collection. Slot 0 holds the title with its suffix.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Sales Man Wise Ledger|PMS|" & 6

            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = UseReportDateUniv 'sk_use report date
            DispRecord(DispStack, 4) = cedt1
            DispRecord(DispStack, 5) = cedt2
            DispRecord(DispStack, 6) = CStr(cdt1)
            DispRecord(DispStack, 7) = CStr(cdt2)
            DispRecord(DispStack, 8) = csalesmancode
            If csalesmancode = "" Then
                Exit Function
            End If
            NK_SALESMANLEDGER(myform, constring, UseReportDateUniv, cedt1, cedt2, cdt1, cdt2, csalesmancode, LoginOperator, RptMenuPath, RptLegend, letterformat)
            ' The stack index is returned under key "1" and the record array under key "2".
            Me.retval11.Add("1", DispStack)
            Me.retval11.Add("2", DispRecord)
            ccon.Close()
            Return retval11
        End If
    End Function
End Class
