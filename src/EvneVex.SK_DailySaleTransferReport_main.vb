' Runs the daily sale/transfer-out report. It settles the date range, asks which invoice types to
' include, records the run in the caller's display stack and then passes everything to
' SK_DailySaleTransferReport. The range comes from the company row's yearfrom and yearto or from
' the passed dates, and it is held in the class-level cdt1 and cdt2. A second ADODB connection
' opened from constring serves the company query and the type dialog.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Printing
Imports System.Collections.Specialized
Imports ADODB
Partial Public Class EvneVex

    Public Function SK_DailySaleTransferReport_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        '
        'using connection string
        '
        On Error Resume Next
        Dim retval As Object
        'retval returnvalue of the function
        Dim errLog As New clsPmsErrorLog
        Dim secondcon As New ADODB.Connection
        '
        'open second connection
        '
        secondcon.Open(constring)
        'initilize the arrary
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        'clear the label
        myform.label3.text = ""
        'clear the text
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        'dialog
        Dim strfromdate As String
        Dim strtodate As String
        Dim textdate As String
        ' When the universal report date is off, a missing range falls back to the company's year
        ' bounds and the date dialog is always shown. When it is on, the dialog appears only if a
        ' bound is missing.
        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            textdate = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(textdate, secondcon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' Under Option Strict Off, a Date compared with "12:00:00 AM" matches the default Date
            ' value, so an unset bound counts as missing.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim dtYearFrom As Date

                dtYearFrom = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 abandons the report and returns retval, which is never assigned
            ' and so is Nothing.
            If SK_CallDateDialog(constring, 0) = 5 Then
                Return retval
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_CallDateDialog(constring, 0) = 5 Then
                    Return retval
                End If
            End If
        End If
        strfromdate = Format(cdt1, "MM/dd/yyyy")
        strtodate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        textdate = ""
        ' The option list given to the selection dialog offers the two invoice types, which are
        ' read back below from grid rows 1 and 2.
        textdate = textdate & "|SL|SALE, TRANSFEROUT"
        Dim label As String

        label = "Select type"
        Dim Init1 As String
        Dim Init2 As String
        Dim Dlgtitle As String


        'call form one party
        Init1 = "2000"
        Init2 = "1"
        Dlgtitle = "Select Invoice Type Report"
        SK_LoadCusparty(textdate, 1, label, Init1, Init2, 1, secondcon, _
                        0, "", "", "", 0, "", _
                        "", "", 0, Nothing, "", 0, "", _
                        "", "", 0, Nothing, "", 0, "", _
                        "", "", 0, Nothing, "", 0, 0, _
                        0, 0, 0, 0, 0, False, Dlgtitle, "", "", False)
        ' A checked reject box means the dialog was closed, so the connection is closed and no
        ' report runs.
        If SK_FrmCusparty.cbCheckReject.Checked Then 'if user clicks close button
            secondcon.Close()
            Return retval
        End If

        Dim bSaleFlag As Integer

        ' Ticking both types or neither gives 3, only row 1 gives 1, and only row 2 gives 2.
        If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
            bSaleFlag = 3
        Else
            If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1) Then
                bSaleFlag = 1
            Else
                If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Then
                    bSaleFlag = 2
                End If
            End If
        End If
        SK_FrmCusparty.Close()

        ' The new stack entry keeps the form, the connection string, the formatted and raw dates
        ' and the type flag next to the report title.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Daily Sale/Transferout Report|PMS|" & CStr(5)

        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = strfromdate
        DispRecord(DispStack, 4) = strtodate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(bSaleFlag)

        SK_DailySaleTransferReport(myform, constring, strfromdate, strtodate, cdt1, cdt2, bSaleFlag, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' DispStack is passed by value, so the incremented counter reaches the caller only through
        ' this collection.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        secondcon.Close()
        Return retval11
    End Function

End Class
