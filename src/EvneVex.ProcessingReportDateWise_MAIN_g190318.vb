' Collects a date range and a set of batch names, then runs the date-wise production report with
' them. Dates come from the caller, from the company year row, or from a date dialog. Batch names
' come from a selection grid filled from batchtable; ticked rows are quoted and joined into one
' comma list, or every row is used when none is ticked. Before the report runs, the request's
' parameters are stored as a new entry on the DispRecord stack.
Imports ADODB
Partial Public Class EvneVex

    Public Sub ProcessingReportDateWise_MAIN_g190318(ByVal myform As Object, ByVal ADOStrcnn As Object, ByVal UseReportDateUniv As Object, ByVal cddt1 As Object, ByVal cddt2 As Object, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As Object)
        ' Any failing statement is skipped and execution carries on with the next one, so a failed
        ' open or query does not stop the method.
        On Error Resume Next

        Dim PMSStrcnn1 As New ADODB.Connection
        Dim StrCnn, server_g, database_g As Object
        Dim sFromDt, sToDt As String
        Dim strsql1 As String

        Dim SelTblName, SelFldName, StrLength_g As String
        Dim SelFldWidth As String

        Dim i, j, k1 As Integer
        Dim strBatchName As String

        StrCnn = ADOStrcnn
        PMSStrcnn1.Open(ADOStrcnn)
        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2
        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid1.Clear()

        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2

        ' Outside the universal report date mode, missing dates are replaced by the company's
        ' yearfrom and yearto, and the dialog is always shown.
        If UseReportDateUniv = False Then

            Dim rss As New ADODB.Recordset

            strsql1 = "SELECT yearfrom, yearto,prefix From company"
            rss.Open(strsql1, PMSStrcnn1, 3)
            ' A date that reads as "12:00:00 AM" is treated as unset, in the same way as a value
            ' that is not a date.
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = "12:00:00 AM" Or Not IsDate(Module1.cdt2) Or Module1.cdt2 = "12:00:00 AM" Then
                Module1.cdt1 = rss.Fields("yearfrom").Value
                Module1.cdt1.AddDays(-1)
                Module1.cdt2 = rss.Fields("yearto").Value
                Module1.cdt1.AddDays(1)
                Module1.h_cdt1 = rss.Fields("yearfrom").Value
                Module1.cdt1.AddDays(-1)
            Else
                Module1.cdt1 = cddt1
                Module1.cdt2 = cddt2
            End If
            rss.Close()

            ' A dialog result of 5 abandons the report after closing the connection.
            If Sk_CallDateDialog(StrCnn, 0) = 5 Then
                PMSStrcnn1.Close()
                Exit Sub
            End If
        Else
            ' In universal mode the dialog appears only when a date is missing, so valid caller
            ' dates skip it.
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = "12:00:00 AM" Or Not IsDate(Module1.cdt2) Or Module1.cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(StrCnn, 0) = 5 Then
                    PMSStrcnn1.Close()
                    Exit Sub
                End If
            Else
            End If
        End If

        ' The report gets the dates both as MM/dd/yyyy strings and as the raw Module1 values.
        sFromDt = Format(Module1.cdt1, "MM/dd/yyyy")
        sToDt = Format(Module1.cdt2, "MM/dd/yyyy")
        cddt1 = Module1.cdt1
        cddt2 = Module1.cdt2

        SelTblName = "select batchtablename from batchtable order by batchtablename"
        SelFldName = "SELECT BATCHNAME"
        StrLength_g = "3500,1500"
        SelFldWidth = "1,1"

        ' Column 1 of the resulting grid holds the tick flag and column 2 holds the batch name, as
        ' read by the loops below.
        Sk_LoadCusparty(SelTblName, 0, SelFldName, StrLength_g, SelFldWidth, 1, PMSStrcnn1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' If the reject box is checked, the connection is closed and no report runs.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            PMSStrcnn1.Close()
        Else
            i = 0
            ' A single row is only the header, so there is no batch to report on.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                PMSStrcnn1.Close()
                Exit Sub
            Else
                For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    ' For example, ticking batches A and C builds "'A','C'" and leaves i at 2,
                    ' ready for an SQL IN list.
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                        If strBatchName = "" Then
                            strBatchName = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2) & "'"
                        Else
                            strBatchName = strBatchName & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2) & "'"
                        End If
                        k1 = k1 + 1
                        i = i + 1
                    End If
                Next j
                ' When nothing is ticked, every listed batch is included instead of none.
                If i = 0 Then
                    For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If strBatchName = "" Then
                            strBatchName = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2) & "'"
                        Else
                            strBatchName = strBatchName & ",'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 2) & "'"
                        End If
                        k1 = k1 + 1
                    Next j
                End If
            End If

            PMSStrcnn1.Close()

            DispStack = DispStack + 1
            ' DispStack is ByVal, so the new top goes back to the caller through Module1.DispStack.
            Module1.DispStack = DispStack

            ' Slots 0 to 7 hold the title, form, connection string, both formatted dates, both raw
            ' dates and the batch list.
            DispRecord(DispStack, 0) = "Production Report Date Wise"
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = StrCnn
            DispRecord(DispStack, 3) = sFromDt
            DispRecord(DispStack, 4) = sToDt
            DispRecord(DispStack, 5) = CStr(Module1.cdt1)
            DispRecord(DispStack, 6) = CStr(Module1.cdt2)
            DispRecord(DispStack, 7) = strBatchName

            Call ProcessingReportDateWise_g190318(myform, StrCnn, sFromDt, sToDt, Module1.cdt1, Module1.cdt2, strBatchName, LoginOperator, server_g, database_g, 0)

            Exit Sub

ErrorHandler:
            MsgBox(Err.Description & " " & Err.Number)

            Exit Sub
        End If

    End Sub


End Class
