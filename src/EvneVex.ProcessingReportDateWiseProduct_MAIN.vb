' Builds a date-wise production report request: it settles the date range from the arguments, the
' company year or a date dialog, then lets the user pick batches from a picker grid. The chosen
' batch names become a quoted, comma-separated list that feeds ProcessingReportDateWiseProduct.
' The request is also pushed as a new entry onto the DispStack/DispRecord display stack, and both
' are returned in retval11. Cancelling, rejecting or finding no batches jumps to one exit label
' that closes the connection and returns Nothing.
Partial Public Class EvneVex

    Public Function ProcessingReportDateWiseProduct_MAIN(ByVal myform, ByVal ADOStrcnn, ByVal UseReportDateUniv, ByVal cddt1, ByVal cddt2, ByVal DispStack, ByVal DispRecord, ByVal LoginOperator)
        On Error Resume Next

        Dim k As New clsPmsErrorLog, sSqlString As String
        Dim sfrmdate As String, stodate As String, cnAccount As New ADODB.Connection, tempcnstring As String
        Dim batchname As String, checkreject As Integer

        Dim k1 As Integer, j As Integer

        '--- set to default argument to this variable
        Dim mistaddbdate As String, mistaddedate As String

        tempcnstring = ADOStrcnn
        cnAccount.Open(ADOStrcnn)

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        SK_FrmCusparty.MSHFlexGrid1.Clear()
        SK_FrmCusparty.MSHFlexGrid1.Clear()

        cdt1 = CDate(cddt1)
        cdt2 = CDate(cddt2)

        ' When the universal report date is off, an invalid or midnight start or end date is
        ' replaced by the company's yearfrom and yearto. The date dialog is then shown in every
        ' case.
        If UseReportDateUniv = False Then
            Dim Rs2 As New ADODB.Recordset
            sSqlString = "SELECT yearfrom, yearto,prefix From company"
            Rs2.Open(sSqlString, cnAccount, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = Rs2.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = Rs2.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = Rs2.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = CDate(cddt1)
                cdt2 = CDate(cddt2)
            End If
            Rs2.Close()
            ' A dialog result of 5 abandons the report.
            If Sk_CallDateDialog(tempcnstring, 0) = 5 Then
                GoTo CANSELLED_REJECTED_NO_DATA_FOUND
            End If
        Else
            ' With the universal report date on, the dialog appears only when a date is invalid or
            ' still at midnight.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(tempcnstring, 0) = 5 Then
                    GoTo CANSELLED_REJECTED_NO_DATA_FOUND
                End If
            End If
        End If


        sfrmdate = Format(cdt1, "MM/dd/yyyy")
        stodate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        Call Sk_LoadCusparty("select batchtablename from batchtable order by batchtablename", 0, "SELECT BATCHNAME", "3500", "1", 1, cnAccount, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' A ticked reject box on the picker counts as a cancel.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            GoTo CANSELLED_REJECTED_NO_DATA_FOUND
        End If
        checkreject = 0
        ' A single row means the grid holds only its header row, so there are no batches.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            GoTo CANSELLED_REJECTED_NO_DATA_FOUND
        End If
        ' Column 1 holds the tick flag and column 2 the batch name. Ticking batches A and C gives
        ' 'A','C'.
        For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 1) = 1 Then
                If batchname = "" Then
                    batchname = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 2) & "'"
                Else
                    batchname = batchname & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 2) & "'"
                End If
                k1 = k1 + 1
                checkreject = checkreject + 1
            End If
        Next j
        ' When nothing is ticked, every listed batch is used.
        If checkreject = 0 Then
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If batchname = "" Then
                    batchname = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 2) & "'"
                Else
                    batchname = batchname & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 2) & "'"
                End If
                k1 = k1 + 1
            Next j
        End If
        ' The connection closes here; the report itself receives only the connection string.
        cnAccount.Close()
        ' Slot 0 of each stack entry holds the report title and tag. Slots 1 to 7 hold what is
        ' needed to rebuild the same report.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Production Report Date Wise" & "|" & "PMS" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = tempcnstring
        DispRecord(DispStack, 3) = sfrmdate
        DispRecord(DispStack, 4) = stodate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = batchname
        ProcessingReportDateWiseProduct(myform, tempcnstring, sfrmdate, stodate, cdt1, cdt2, batchname, LoginOperator, mistaddbdate, mistaddedate, 0)
        retval11.Clear()
        ' The count is returned under key "1" and the array under key "2", so the caller receives
        ' the updated stack.
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
CANSELLED_REJECTED_NO_DATA_FOUND:
        cnAccount.Close()
        Exit Function
    End Function
End Class
