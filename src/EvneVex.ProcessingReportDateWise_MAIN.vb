' Collects a date range and a set of batch names, then runs the date-wise processing report with
' them. The dates come from the caller, the company year table or the date dialog, and the batch
' names come from a checkable picker grid. The choices are pushed onto the display stack before
' ProcessingReportDateWise runs, and the stack and records are returned in retval11.
Imports System.Data.SqlClient




Partial Public Class EvneVex

    Function ProcessingReportDateWise_MAIN(ByVal myform As Object, ByVal ADOStrcnn As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String) As Object
        On Error Resume Next

        Dim FE As New clsPmsErrorLog

        Dim mFYDDMMYYYYFrom As String
        Dim mFYDDMMYYYYTo As String
        Dim sSql As String
        Dim AdoCnnUniv As New ADODB.Connection
        Dim rst11 As ADODB.Recordset
        Dim J As Integer
        Dim mylist As Integer
        Dim mytotsel As Integer = 0
        Dim mySelLis As String


        AdoCnnUniv.Open(ADOStrcnn)
        myform.mshflexgrid1.rows = 0 : myform.mshflexgrid1.set_cols(0)


        ' cdt1 and cdt2 are shared fields, so they are seeded from the arguments before a default
        ' or the dialog can replace them.
        cdt1 = cddt1
        cdt2 = cddt2

        Sk_FrmCusparty.MSHFlexGrid1.Clear()
        Sk_FrmCusparty.MSHFlexGrid1.Clear()
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            rst11 = New ADODB.Recordset
            sSql = "SELECT yearfrom, yearto,prefix From company"
            rst11.Open(sSql, AdoCnnUniv, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A value that is not a date, or that prints as a bare midnight, counts as not
            ' supplied, and the company's yearfrom and yearto are used instead.
            If IsDate(cdt1) = 0 Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = 0 Or cdt2 = "12:00:00 AM" Then
                cdt1 = rst11.Fields("yearfrom").Value : cdt1.AddDays(-1) : cdt2 = rst11.Fields("yearto").Value : cdt1.AddDays(1)
                h_cdt1 = rst11.Fields("yearfrom").Value : cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If


            rst11.Close()
            ' A dialog result of 5 cancels the report, and the connection is closed before
            ' leaving.
            If Sk_CallDateDialog(ADOStrcnn, 0) = 5 Then AdoCnnUniv.Close() : Exit Function
        Else
            ' When the shared report date is in use, the dialog is shown only if a date is
            ' missing.
            If IsDate(cdt1) = 0 Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = 0 Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(ADOStrcnn, 0) = 5 Then AdoCnnUniv.Close() : Exit Function
            End If
        End If


        ' The dates are formatted month first for the report call and the stored record, and cddt1
        ' and cddt2 get the final dates.
        mFYDDMMYYYYFrom = Format$(cdt1, "MM/dd/yyyy")
        mFYDDMMYYYYTo = Format$(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2

        Dim sSqlbt As String = "select batchtablename from batchtable order by batchtablename"
        Dim ssSqlbtColumns As String = "SELECT BATCHNAME"
        Dim ssSqlbtColumnWidth As String = "3500,1500"
        Dim ssSqlbtColVisible As String = "1,1"
        Sk_LoadCusparty(sSqlbt, 0, ssSqlbtColumns, ssSqlbtColumnWidth, ssSqlbtColVisible, 1, AdoCnnUniv, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' If the picker is rejected, or it lists nothing but its header row, the report ends
        ' without running.
        If Sk_FrmCusparty.cbCheckReject.Checked Then
            AdoCnnUniv.Close()
            Exit Function
        End If
        mytotsel = 0
        If Sk_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            AdoCnnUniv.Close()
            Exit Function
        End If
        ' A row is checked when its column 1 holds 1, and its column 2 name is quoted and joined,
        ' so checking A and C gives 'A','C'.
        For mylist = 1 To Sk_FrmCusparty.MSHFlexGrid1.Rows - 1
            If Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(mylist, 1) = 1 Then
                If mySelLis = "" Then
                    mySelLis = "'" & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(mylist, 2) & "'"
                Else
                    mySelLis = mySelLis & "," & "'" & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(mylist, 2) & "'"
                End If
                J = J + 1
                mytotsel = mytotsel + 1
            End If
        Next
        ' If nothing is checked, every listed batch is included.
        If mytotsel = 0 Then
            For mylist = 1 To Sk_FrmCusparty.MSHFlexGrid1.Rows - 1
                If mySelLis = "" Then
                    mySelLis = "'" & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(mylist, 2) & "'"
                Else
                    mySelLis = mySelLis & "," & "'" & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(mylist, 2) & "'"
                End If
                J = J + 1
            Next

        End If

        AdoCnnUniv.Close()


        ' The new entry holds the title, form, connection string, both date forms and the batch
        ' list in columns 0 to 7.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Production Report Date Wise" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = ADOStrcnn
        DispRecord(DispStack, 3) = mFYDDMMYYYYFrom
        DispRecord(DispStack, 4) = mFYDDMMYYYYTo
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = mySelLis

        ProcessingReportDateWise(myform, ADOStrcnn, mFYDDMMYYYYFrom, mFYDDMMYYYYTo, cdt1, cdt2, mySelLis, LoginOperator, "", "", 0)
        ' retval11 is cleared and refilled so the caller reads the stack count under key 1 and the
        ' records under key 2.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Return retval11

    End Function

End Class
