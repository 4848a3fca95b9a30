' Collects a date range and a group selection, then runs the group product detail report and
' records how to run it again. The dates come from the caller, from the company table's yearfrom
' and yearto, or from a date dialog. A selection form then supplies invoice-type and group
' choices, which become a stock-reject code and a quoted group list. These values are pushed onto
' the caller's display stack, passed to Sk_GroupProductDetailReport, and returned with the stack
' depth in retval11, while the class-level cdt1 and cdt2 carry the chosen dates between steps.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Partial Public Class EvneVex
	
    Function Sk_GroupProductDetailReport_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) ' PRODUCT Items

        ' Errors are not raised here; each failing statement is skipped and execution continues
        ' with the next one.
        On Error Resume Next

        Dim g As Object

        Dim str As String

        Dim tdatestr As String
        Dim fdatestr As String

        Dim errlog As New clsPmsErrorLog


        Dim conn As New ADODB.Connection
        Dim rs As ADODB.Recordset


        ' The connection stays open through the selection form and is closed on each exit path
        ' below.
        conn.Open(constring)
        ' Clears the caller's grid, label and caption before the new report output is written.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        Dim yearfrom As Date

        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            Dim sql As String
            sql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sql, conn, ADODB.CursorTypeEnum.adOpenStatic)

            ' If either end is not a date or equals the time-only value 12:00:00 AM, the company's
            ' yearfrom and yearto become the range.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rs.Fields("yearto").Value)
                cdt1.AddDays(1)

                yearfrom = CDate(rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()

            ' A dialog result of 5 ends the function with the connection closed and no value
            ' returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                conn.Close()
                Exit Function
            End If
        Else
            ' When UseReportDateUniv is set, the dialog is shown only if a date is missing.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    conn.Close()
                    Exit Function
                End If
            End If
        End If


        ' tdatestr holds the start date cdt1 and fdatestr the end date cdt2, both formatted as
        ' MM/dd/yyyy.
        tdatestr = Format(cdt1, "MM/dd/yyyy")
        fdatestr = Format(cdt2, "MM/dd/yyyy")

        ' Writes the chosen dates back into the ByVal parameters.
        cddt1 = cdt1
        cddt2 = cdt2

        str = ""
        str = "|SL|SALE, TRANSFEROUT"

        Dim SelectStr As String
        SelectStr = "Select Distinct Groupname As Groupname From Product order By Groupname"

        Dim Reject As Boolean
        Dim stacknos As String
        Dim stkRej As Integer
        Dim j, z As Integer
        ' Shows the selection form with the invoice-type list from str and the group list from
        ' SelectStr; its grids and reject checkbox are read after it returns.
        Call Sk_LoadCusparty(str, 1, "Select type", "2000", "1", 1, conn, 0, "", "", SelectStr, 0, "GROUP NAME ", "3000", "1", 1, conn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type / Group Wise Report", "", "", False)

        'FILL CHOICE AND REJECT

        Reject = SK_FrmCusparty.cbCheckReject.Checked

        If Reject = True Then
            conn.Close()
        Else
            ' Rows 1 and 2 of the first grid are the two invoice types. If both or neither are
            ' marked 1, the code is 3; if only row 1 is marked, it is 1; if only row 2 is marked,
            ' it is 2.
            If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
                stkRej = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                stkRej = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                stkRej = 2
            End If

            'Find out whether group is chosen

            j = 0

            ' A group grid holding only its header row means there are no groups to report.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                conn.Close()
                Exit Function
            End If

            ' Builds a quoted, comma-separated list from rows marked 1, so marking groups A and C
            ' gives 'A','C'.
            For g = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(g, 1) = 1 Then
                    If stacknos = "" Then
                        stacknos = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(g, 2) & "'"
                    Else
                        stacknos = stacknos & ",'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(g, 2) & "'"
                    End If
                    z = z + 1
                    j = j + 1
                End If
            Next g

            ' When no group is marked, every listed group is included instead.
            If j = 0 Then
                'Suppose group is not chosen, still, I want all groups(except rejected), not just that group Only.
                For g = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If stacknos = "" Then
                        stacknos = "'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(g, 2) & "'"
                    Else
                        stacknos = stacknos & ",'" & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(g, 2) & "'"
                    End If
                    z = z + 1
                Next g
            End If

            SK_FrmCusparty.Close()

            ' Pushes the report title and all report arguments onto the display stack so the
            ' report can be shown again later.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "GROUP WISE STOCK REPORT" & "|" & "PMS" & "|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = tdatestr
            DispRecord(DispStack, 4) = fdatestr
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(stkRej)
            DispRecord(DispStack, 8) = stacknos

            Call Sk_GroupProductDetailReport(myform, constring, tdatestr, fdatestr, cdt1, cdt2, stkRej, stacknos, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

            ' Key 1 of retval11 holds the new stack depth and key 2 holds the updated record
            ' array.
            retval11.Clear()
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)


            conn.Close()

            Return retval11


        End If

    End Function
End Class
