' Runs the cheque issue/received report. It settles the date range, asks the user for a clearing
' status and a date type, records the run in the caller's display stack and passes the selections
' to SK_VoucherReportCheque. Incoming dates are held in the shared cdt1 and cdt2 before being
' formatted. Cancelling the date dialog, or rejecting the selection, closes the connection and
' returns without a result.
Imports VB = Microsoft.VisualBasic
Imports EvneVex.EvneVex
Imports ADODB

Imports SkSmesNet.SkSmesNet
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class EvneVex

        Function SK_VoucherReportCheque_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        ' With On Error Resume Next, a failing query or dialog call skips that line and the method
        ' carries on with whatever values are already set.
        On Error Resume Next
        Dim clsError As New clsPmsErrorLog
        Dim cn As New Connection
        Dim myType As String
        Dim choice As Integer
        Dim cdt1l As Date
        Dim cdt2l As Date
        cn.Open(constring)

        myform.mshflexgrid1.rows = 0

        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.Text = ""


        cdt1 = cddt1
        cdt2 = cddt2
        'CHECK FOR AVAILABLE DATE RANGE**********START***********
        If Not UseReportDateUniv = True Then
            Dim rs44 As New Recordset
            Dim sql44 As String
            Dim prefix As String
            sql44 = "SELECT yearfrom, yearto,prefix From company"
            rs44.Open(sql44, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' An unset Date equals midnight of the default date, so comparing it with "12:00:00
            ' AM" finds dates the caller left empty. In that case the company's yearfrom and
            ' yearto become the range.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = rs44.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs44.Fields("yearto").Value
                cdt1.AddDays(1)
                cdt1l = rs44.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rs44.Close()
            ' On this path the date dialog is shown every time, and a return value of 5 cancels
            ' the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' When UseReportDateUniv is True, the dialog appears only if a date is still unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then

                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If

        End If

        'CHECK FOR AVAILABLE DATE RANGE**********END***********


        Dim rdt1 As String
        Dim rdt2 As String
        Dim rtype As String
        Dim tempval As String
        Dim PARAM1 As String
        Dim title As String
        Dim sql As String
        Dim rsfind As String
        Dim tempno As String
        rdt1 = Format(cdt1, "MM/dd/yyyy")
        rdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        sql = "|SL|ALL,CLEARED,NOT CLEARED"

        rsfind = "SELECT TYPE"
        tempval = "2000"
        tempno = "1"

        myType = "MOPDATE,|SL|MDATE"
        rsfind = "SELECT DATE TYPE"
        tempval = "2000"
        tempno = "1"

        title = "Select Invoice Type Date Wise Report"


        Sk_LoadCusparty(sql, 1, rsfind, tempval, tempno, 2, cn, 0, "", "", myType, 1, rtype, tempval, tempno, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, title, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If

        ' choice is the first of rows 1 to 3 in the first grid marked 1, following the three
        ' entries listed in sql. It stays 0 if no row is marked.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            choice = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            choice = 2
        ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(3, 1) = 1 Then
            choice = 3
        End If

        ' PARAM1 takes column 2 of the first marked row of the second grid. For example, marking
        ' only row 2 gives TextMatrix(2, 2).
        If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
            PARAM1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 2)
        ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            PARAM1 = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 2)
        End If
        SK_FrmCusparty.Close()

        ' DispStack is passed by value, so the caller sees the new depth only through retval11.
        ' DispRecord is an array, so the caller sees its new row directly.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "CHEQUE ISSUE/RECEIVED DETAIL|PMS|" & 5

        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = rdt1
        DispRecord(DispStack, 4) = rdt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(choice)
        DispRecord(DispStack, 8) = PARAM1

        SK_VoucherReportCheque(myform, constring, rdt1, rdt2, cdt1, cdt2, choice, PARAM1, LoginOperator, RptMenuPath, RptLegend, LetterFormat)

        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11
    End Function

End Class
