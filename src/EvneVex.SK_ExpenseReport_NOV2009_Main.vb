' Builds the monthly expense report: it picks a date range and a set of account groups, runs the
' report, and records the run so it can be shown again. The shared dates cdt1/cdt2 are set from
' the arguments, the company year, or the date dialog. A group picker is then loaded, and its grid
' is read into a quoted, comma-joined list of group codes. The range, the group flag and the list
' go both to SK_ExpenseReport_NOV2009 and into a new DispRecord row, and retval11 returns the new
' stack depth and the record array.
Partial Public Class EvneVex

    Function SK_ExpenseReport_NOV2009_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With Resume Next, any statement that fails is skipped and the next one runs, so a failed
        ' query leaves its values unset instead of stopping the method.
        On Error Resume Next
        Dim xyz
        Dim lobj_ErrorLog As New clsPmsErrorLog
        Dim PmsConn As New ADODB.Connection
        PmsConn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        Dim bstr1 As String, bstr2 As String
        Dim mseldate1 As String, mseldate2 As String
        Dim mseldate3 As String, mseldate4 As String
        Dim cddt3 As Date, cddt4 As Date
        Dim mselect As String
        Dim objctl, mtnsqno As Long
        Dim mcusdescp As String, mleftcaption As String, mcolwidth As String, maligncaption As String
        Dim malign As String
        Dim ObjFlexControl As Object, objctlcushn As Object
        Dim CtlCusName As String, CtlCusControlHn As String
        Dim ad As String, adt3 As String, ad2 As String

        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim objSelf As Object

        objSelf = myform
        Dim xyzz

        ' From here on the method reads the class-level cdt1/cdt2, not the parameters.
        cdt1 = cddt1
        cdt2 = cddt2

        ' When the universal report date is off, the company's yearfrom/yearto fill in a missing
        ' or midnight-only date, and the date dialog is always shown; when it is on, the dialog
        ' appears only if a date is missing.
        If UseReportDateUniv = False Then
            ad = "SELECT yearfrom, yearto,prefix From company"
            Dim Rs As New ADODB.Recordset
            Rs.Open(ad, PmsConn, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = (Rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = (Rs.Fields("yearto").Value)
                cdt1.AddDays(1)
                cddt3 = (Rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Rs.Close()
            ' A dialog result of 5 closes the connection and ends the method with no report.
            If Sk_CallDateDialog(constring, 0) = 5 Then PmsConn.Close() : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then PmsConn.Close() : Exit Function
            End If
        End If
        '---Mseldate1 = Year From 
        '---Mseldate2 = Year To
        mseldate1 = Format(cdt1, "MM/dd/yyyy")
        ' Both dates become MM/dd/yyyy text, so 3 April 2009 becomes 04/03/2009.
        mseldate2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then Exit Function
        If Not IsDate(cdt2) Then Exit Function

        ad = "Select groupname, groupaccno From groupaccount order By groupname"
        mleftcaption = "Group Name"
        mcolwidth = "3000,1000"
        maligncaption = "1,1"
        mcusdescp = "Select Group Wise Report"
        Sk_LoadCusparty(ad, 0, mleftcaption, mcolwidth, maligncaption, 1, PmsConn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, mcusdescp, "", "", False)
        '*************Collect Selected Groups From Grid********************************************''''
        Dim mingroup As Integer, iser0 As Object, iser1 As Object
        Dim msersaccodeFrom As String, mLastBusname As String
        ' If the reject box is ticked, the connection is closed and the method returns without a
        ' report or a record.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            PmsConn.Close()
        Else
            ' A grid with one row holds only the header, so no groups can be chosen.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                PmsConn.Close()
                Exit Function
            Else
                mingroup = 0
                ' mingroup turns 5 as soon as any row has 1 in column 1, meaning at least one
                ' group was ticked.
                For iser0 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(iser0, 1) = 1 Then
                        mingroup = 5
                        Exit For
                    End If
                Next
                For iser1 = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    ' With nothing ticked every row is used, otherwise only ticked rows. For rows
                    ' A and B with only B ticked the list is 'B'; with none ticked it is 'A','B'.
                    ' Codes containing an apostrophe are left out.
                    If mingroup = 0 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(iser1, 1) = 1 Then
                        If InStr(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(iser1, 2), "'") = 0 Then
                            If msersaccodeFrom = "" Then
                                msersaccodeFrom = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(iser1, 2) & "'"
                            Else
                                msersaccodeFrom = msersaccodeFrom & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(iser1, 2) & "'"
                            End If
                        End If
                    End If
                Next
                SK_FrmCusparty.Close()
                ' The next stack slot gets the title, form, connection string, dates, group flag
                ' and code list.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "Expense Monthly Accounts Special" & "|" & "PMS" & "|" & CStr(3)
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(cdt1)
                DispRecord(DispStack, 4) = CStr(cdt2)
                DispRecord(DispStack, 5) = mseldate1
                DispRecord(DispStack, 6) = mseldate2
                DispRecord(DispStack, 7) = CStr(mingroup)
                DispRecord(DispStack, 8) = msersaccodeFrom

                SK_ExpenseReport_NOV2009(myform, constring, cdt1, cdt2, mseldate1, mseldate2, mingroup, msersaccodeFrom, LoginOperator)

                objSelf = Nothing
                ' DispStack is passed by value, so the caller gets the incremented depth back only
                ' through retval11, together with DispRecord.
                retval11.Clear()
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)

                'Open Conn Close when End
                PmsConn.Close()
                Return retval11
            End If
        End If
    End Function

End Class
