' Builds a purchase or transfer-in product detail report filtered by bill numbers. It settles the
' date range from the caller, the company year or a date dialog, then uses the shared
' SK_FrmCusparty picker twice: first to choose the source tables, then to choose bills. The chosen
' values are pushed onto the caller's DispRecord stack and handed to
' Sk_PurProductDetailSno_100909. Cancelling the dialog or the picker closes the connection and
' returns no result.
Imports System.Collections.Specialized

Partial Public Class EvneVex
    Public Function Sk_PurProductDetailSno_100909_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' Any runtime error moves straight on to the next statement, so a failed query or grid
        ' read does not stop the report.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim lcn As New ADODB.Connection
        lcn.Open(constring)
        myform.Mshflexgrid1.rows = 0
        myform.Mshflexgrid1.set_Cols(0)
        myform.Label3.text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim strnewfr, strnewto, sqltitle As String
        Dim typ As String
        Dim FrmDate As Date
        Dim rptname As String
        Dim dictyp As Integer
        If Not UseReportDateUniv Then
            'FLAG FOR ASKING DATES
            Dim rs As New ADODB.Recordset
            sqltitle = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sqltitle, lcn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' The comparison with "12:00:00 AM" matches a Date that was never assigned, so either
            ' an invalid date or an unassigned date falls back to the company's financial year.
            If Not (IsDate(cdt1) = True) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2) = True) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                FrmDate = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 means the user cancelled, so the report is abandoned before any
            ' picker appears.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                lcn.Close()
                Exit Function
            End If
        Else
            'XXXXX FLAG FOR ASKING DATES XXXXXXXXX
            If Not (IsDate(cdt1) = True) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2) = True) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    lcn.Close()
                    Exit Function
                End If
            End If
            'XXXXX FLAG FOR ASKING DATES XXXXXXXXX
        End If

        ' The MM/dd/yyyy strings are stored in the stack record and passed to the report routine,
        ' while cdt1 and cdt2 keep the Date values.
        strnewfr = Format(cdt1, "MM/dd/yyyy")
        strnewto = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim cols As String
        Dim clubb As String

        sqltitle = ""
        ' The leading "|SL|" list offers two fixed choices, so picker row 1 is PURCHASE and row 2
        ' is TRANSFERIN.
        sqltitle = "|SL|PURCHASE, TRANSFERIN"
        clubb = "Select type"
        cols = "2000"
        typ = "1"
        rptname = "Select Invoice Type Report"
        Sk_LoadCusparty(sqltitle, 1, clubb, cols, typ, 1, lcn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, rptname, "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo cancel
        End If
        ' If both rows are ticked, or neither is, dictyp 3 and a UNION of both tables are used; a
        ' single tick gives 1 for Purchase or 2 for Transferin.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
            dictyp = 3
            ' Sorting by the length of Sno before its value gives numeric order for same-type
            ' numbers, for example 9 before 10.
            sqltitle = "Select Type + '-' + Sno As [No],Len(Sno) As Linv,Type As Type From Purchase UNION Select Type + '-' + Sno As [No],Len(Sno) As Linv,Type As Type From Transferin Order By Type,Linv,[No]"
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                dictyp = 1
                sqltitle = "Select Type + '-' + Sno As [No],Len(Sno) As Linv From Purchase Order By Type,Len(Sno),Sno"
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    dictyp = 2
                    sqltitle = "Select Type + '-' + Sno As [No],Len(Sno) As Linv From Transferin Order By Type,Len(Sno),Sno"
                End If
            End If
        End If
        clubb = "BILL WISE"
        cols = "3000"
        typ = "1"
        rptname = "Select Bill Wise Report"
        Sk_LoadCusparty(sqltitle, 0, clubb, cols, typ, 1, lcn, 0, "Extra Character", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, rptname, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo cancel
        End If
        Dim i, row, s As Integer
        Dim invno As String
        Dim Strtot As Double
        i = 0
        ' A grid that holds only its header row has no bills to choose from.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            GoTo cancel
        End If
        ' Ticked bill numbers are quoted and joined for an SQL IN list; ticking PU-12 and TI-3
        ' gives 'PU-12','TI-3'.
        For row = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            'XXXXXXXXXXXXX FOR RADIO BTN XXXXXXXXXXXXXXXX
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(row, 1) = 1 Then
                If invno = "" Then
                    invno = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(row, 2) & "'"
                Else
                    invno = invno & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(row, 2) & "'"
                End If
                s = s + 1
                i = i + 1
            End If
        Next row
        'XXXXXXXXXXXXX FOR RADIO BTN XXXXXXXXXXXXXXXX
        If i = 0 Then
            For row = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If invno = "" Then
                    invno = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(row, 2) & "'"
                Else
                    invno = invno & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(row, 2) & "'"
                End If
                s = s + 1
            Next row
        End If
        If Not SK_FrmCusparty.Text1.Text = "" Then
            ' Val reads the leading number in the text box and yields 0 when there is none; an
            ' empty box leaves Strtot at 0.
            Strtot = Val(SK_FrmCusparty.Text1.Text)
        End If
        SK_FrmCusparty.Close()
        LCN.Close()
        ' DispStack is passed ByVal, so the incremented depth reaches the caller only through the
        ' returned collection. DispRecord is an array, so the caller sees the writes made to it.
        DispStack = DispStack + 1
        ' Slots 1 to 9 hold everything the report call below needs, so the report can be run again
        ' later from this record.
        DispRecord(DispStack, 0) = "Purchase Product Wise Report" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = strnewfr
        DispRecord(DispStack, 4) = strnewto
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(dictyp)
        DispRecord(DispStack, 8) = invno
        DispRecord(DispStack, 9) = CStr(Strtot)

        Sk_PurProductDetailSno_100909(myform, constring, strnewfr, strnewto, cdt1, cdt2, dictyp, invno, Strtot, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        ' The new stack depth and the record array go back to the caller in retval11 under the
        ' keys "1" and "2".
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
' The cancel path skips the stack push and returns no value.
cancel:
        lcn.Close()
    End Function
End Class
