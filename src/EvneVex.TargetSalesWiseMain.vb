' Produces a salesman-wise target sales report. It first settles the date range, using either the
' caller's dates or the company year, and lets a date dialog cancel the run. It then shows a
' picking grid of accounttype-30 parties and joins the chosen party codes into one comma-separated
' string. The run's inputs are pushed onto the DispStack/DispRecord pair, MainTargetSalesMan
' builds the report, and retval11 returns the stack and record.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex
	Function TargetSalesWiseMain(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As String, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, Byval LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Because of Resume Next, a failing statement, such as cnn.Open, is skipped and the steps
        ' after it still run.
        On Error Resume Next
        Dim cusparty As Object
        Dim i As Object
        Dim cnn As New ADODB.Connection
        cnn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.Label3.Text = ""
        myform.text = ""
        ' cdt1 and cdt2 are not locals, so the range set here stays outside this call and is later
        ' passed to MainTargetSalesMan.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim strsql, strsql1, strDate1, strDate2, strcode, code1, CompanyDate1, converCompanyDate1, Prefix, strparty, cellwidth3, Cellalignment3, Caption As String
        Dim CompanyDatexvc As Date
        Dim testsql, cntcusparty As Integer
        'on 26/12/2009 for Use Range
        If UseReportDateUniv = False Then
            Dim rscheck As New ADODB.Recordset
            Dim tstsql As String
            tstsql = "SELECT yearfrom, yearto,prefix From company"
            rscheck.Open(tstsql, cnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A missing date, or a bare midnight value, counts as unset. The three AddDays calls
            ' net one day back, so cdt1 ends as yearfrom minus one day.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rscheck("yearfrom").Value
                cdt1 = cdt1.AddDays(-1)
                cdt2 = rscheck("yearto").Value
                cdt1 = cdt1.AddDays(1)
                CompanyDatexvc = rscheck("yearfrom").Value
                cdt1 = cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rscheck.Close()
            ' The date dialog is shown in either case, and a return of 5 ends the run before any
            ' party is picked.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cnn.Close()
                Exit Function
            End If
        Else
            ' In this branch the dialog opens only when a caller date is unset.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cnn.Close()
                    Exit Function
                End If
            End If
        End If
        ' The range is held as month/day/year strings, which are stored in the stack record and
        ' handed on.
        strDate1 = Format(cdt1, "MM/dd/yyyy")
        code1 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        strsql = "SELECT party.pname,party.pcode FROM party WHERE party.accounttype=30 ORDER BY PNAME"
        strsql1 = "SELECT SALESMAN, PCODE"
        cellwidth3 = "3500,1500"
        Cellalignment3 = "1,1"
        Caption = "Select Target Wise SalesMan Report"
        Sk_LoadCusparty(strsql, 0, strsql1, cellwidth3, Cellalignment3, 1, cnn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Caption, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cnn.Close()
            Exit Function
        End If
        cntcusparty = 0
        ' A single row means the grid holds only its header, so there are no parties to report.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cnn.Close()
            Exit Function
        End If
        ' Column 1 flags a ticked row with 1, and column 3 holds the party code. Ticks on two rows
        ' with codes A and B give "A,B".
        For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                If (strparty) = "" Then
                    strparty = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    strparty = strparty & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                testsql = testsql + 1
                cntcusparty = cntcusparty + 1
            End If
        Next
        ' When nothing is ticked, every listed party's code is used.
        If cntcusparty = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If (strparty) = "" Then
                    strparty = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                Else
                    strparty = strparty & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                End If
                testsql = testsql + 1
            Next
        End If
        ' When the list is empty, the function returns Nothing without recording anything.
        If (strparty) = "" Then
            Exit Function
        End If

        'on 26/12/2009 for Use Range
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Sales Man Wise Ledger|PMS|" & 6
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = UseReportDateUniv
        DispRecord(DispStack, 4) = strDate1
        DispRecord(DispStack, 5) = code1
        DispRecord(DispStack, 6) = CStr(cdt1)
        DispRecord(DispStack, 7) = CStr(cdt2)
        DispRecord(DispStack, 8) = strparty

        If (strparty) = "" Then
            Exit Function
        End If
        Call MainTargetSalesMan(myform, constring, UseReportDateUniv, strDate1, code1, cdt1, cdt2, strparty, LoginOperator,RptMenuPath,RptLegend,letterformat)

        ' retval11 carries the stack counter under key "1" and the record array under key "2".
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cnn.Close()
        Return retval11

    End Function
  
End Class
