' Gathers the options for a salesman or route-wise outstanding report, runs the report, and
' returns the details needed to re-run it. The period comes from the caller's dates, from the
' company year bounds, or from a date dialog, and is held in the class-level cdt1 and cdt2. A
' selection form loaded through Sk_LoadCusparty supplies invoice options, salesmen, headquarters
' and a due-date mode, and its grids are read before the form is closed. The choices are stored in
' a new DispRecord row, passed to SK_SalesmanOutstandingsAnalysis, and returned with DispStack in
' the shared retval11 collection.
Option Strict Off
Option Explicit On

Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility
Imports System.Data.SqlClient
Partial Public Class EvneVex

    Public Function SK_SalesmanOutstandingsAnalysis_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any failing statement is skipped and the next one runs, so a failed open or a failed
        ' grid read does not stop the function.
        On Error Resume Next

        Dim cn As New clsPmsErrorLog
        Dim globalcn As New ADODB.Connection
        Dim s As String
        Dim cdval As Object
        Dim nod As Integer
        Dim dt1, dt2 As String
        Dim str9, str13 As String
        Dim I, exactdetail, J, selectby, lastdate As Integer
        Dim oldyearfrom As Date
        Dim dformat As Integer

        globalcn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim rslocal As New ADODB.Recordset
            s = "SELECT yearfrom, yearto,prefix From company"
            rslocal.Open(s, globalcn, 3)
            ' The company year bounds are used when either date is not a date or equals the
            ' default date, which prints as "12:00:00 AM".
            If IsDate(cdt1) = False Or CDate(cdt1) = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or CDate(cdt2) = CDate("12:00:00 AM") Then
                cdt1 = rslocal.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rslocal.Fields("yearto").Value
                cdt1.AddDays(1)
                oldyearfrom = rslocal.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rslocal.Close()
            ' A dialog result of 5 closes the connection and ends without a report or a return
            ' value.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then globalcn.Close() : Exit Function
        Else

            If IsDate(cdt1) = False Or CDate(cdt1) = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or CDate(cdt2) = CDate("12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then globalcn.Close() : Exit Function
            End If
        End If
        dt1 = Format(cdt1, "MM/dd/yyyy")
        dt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        Dim strQuery, MYSELECT, MYSELECT1, strQuery1 As String
        Dim head1, head2, head3, head4 As String
        Dim width1, width2, width3, width4 As String
        Dim flag1, flag2, flag3, flag4 As String

        strQuery = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT,ONE LINE SPACE,ORDER BY PARTY"
        head1 = "SELECT"
        width1 = "3500"
        flag1 = "1"

        MYSELECT = "Select Distinct Party.Pname As Party From Party Where Party.accounttype = (30) Order By Party.Pname"
        head2 = "SALESMAN NAME"
        width2 = "3500"
        flag2 = "1"

        MYSELECT1 = "Select districtname From district Order By districtname"
        head3 = "HQtr NAME"
        width3 = "3500"
        flag3 = "1"

        strQuery1 = "|SL|ALL,DUE DAYS WISE,DUE DATE WISE"
        width4 = "3500"
        flag4 = "1"
        Dim mYHead As String
        mYHead = "Select Invoice Type / SalesMan / HQtr"

        ' The four lists are the option rows, salesmen from accounts of type 30, districts and the
        ' due-selection mode, and they fill MSHFlexGrid1 to MSHFlexGrid4 on the form that is read
        ' below.
        Sk_ModCusparty.Sk_LoadCusparty(strQuery, 1, head1, width1, flag1, 1, globalcn, 1, "", "HQtr SUB-TOTAL", MYSELECT, 0, head2, width2, flag2, 1, globalcn, MYSELECT1, 0, head3, width3, flag3, 1, globalcn, strQuery1, 1, head4, width4, flag4, 2, globalcn, "", 0, 0, 0, 0, 0, 0, 0, True, mYHead, "", "", False)
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            globalcn.Close()
            Exit Function
        End If
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            globalcn.Close()
            Exit Function
        End If
        ' Rows 1 to 3 of MSHFlexGrid4 give selectby values 1 to 3, and a later checked row
        ' overrides an earlier one. If no row is checked, selectby stays 0 and cdval stays empty,
        ' so it is stored as "".
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(1, 1) = 1 Then
            selectby = 1
        End If
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(2, 1) = 1 Then
            cdval = InputBox("No. Of Due Days:", "SalesMan Outstandings")
            cdval = Val(cdval)
            selectby = 2
        End If
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(3, 1) = 1 Then
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then globalcn.Close() : Exit Function
            dt1 = Format(cdt1, "MM/dd/yyyy")
            dt2 = Format(cdt2, "MM/dd/yyyy")
            selectby = 3
        End If

        ' nod comes from option rows 1 and 2: row 1 alone gives 1, row 2 alone gives 2, and both
        ' or neither give 3.
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                nod = 3
            Else
                nod = 1
            End If
        Else
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                nod = 2
            Else
                nod = 3
            End If
        End If
        J = 0

        ' J becomes 5 only if at least one salesman row is checked. Otherwise J stays 0 and the
        ' next loop takes every salesman.
        For I = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 1)) = 1 Then
                J = 5
                Exit For
            End If
        Next
        For I = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If J = 0 Or Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 1)) = 1 Then
                If str9 = "" Then
                    ' Single quotes are doubled so a name such as A'B becomes 'A''B' in the
                    ' quoted, comma-separated SQL list.
                    str9 = "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2), "'", "''") & "'"
                Else
                    str9 = str9 & ",'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2), "'", "''") & "'"
                End If
            End If
        Next
        ' Unlike the salesman list, str13 takes only checked headquarters rows, so str13 stays
        ' empty when none is checked.
        For I = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If Val(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 1)) = 1 Then
                If str13 = "" Then
                    str13 = "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 2), "'", "''") & "'"
                Else
                    str13 = str13 & ",'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(I, 2), "'", "''") & "'"
                End If
            End If
        Next

        If Sk_ModCusparty.SK_FrmCusparty.Check1.Checked = True Then
            exactdetail = 1
        Else
            exactdetail = 0
        End If
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
            lastdate = 1
        Else
            lastdate = 0
        End If
        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then
            dformat = 1
        Else
            dformat = 0
        End If

        ' The form is closed only after all of its grids and check boxes have been read.
        Sk_ModCusparty.SK_FrmCusparty.Close()

        ' DispStack is passed ByVal, so the incremented value reaches the caller only through
        ' retval11 item "2"... item "1".
        DispStack = DispStack + 1

        ' Each DispRecord row keeps the title, the form, the connection string, both date formats
        ' and every selection, which is enough to run the report again. The array is a reference
        ' type, so the caller's array receives these writes.
        DispRecord(DispStack, 0) = "SALESMAN/ROUTE WISE OUTSTANDING|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = dt1
        DispRecord(DispStack, 4) = dt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(nod)
        DispRecord(DispStack, 8) = str9
        DispRecord(DispStack, 9) = str13
        DispRecord(DispStack, 10) = CStr(cdval)
        DispRecord(DispStack, 11) = CStr(exactdetail)
        DispRecord(DispStack, 12) = CStr(lastdate)
        DispRecord(DispStack, 13) = CStr(dformat)
        SK_SalesmanOutstandingsAnalysis(myform, constring, dt1, dt2, cdt1, cdt2, nod, str9, str13, cdval, exactdetail, lastdate, dformat, selectby, LoginOperator)
        ' retval11 is clearing shared state, so the returned collection holds only the new stack
        ' depth under "1" and the record array under "2".
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        globalcn.Close()
        Return retval11

    End Function

End Class
