' Collects a date range and a set of parties for a replace-in/replace-out bill copy report, then
' runs that report and records how it was run. It opens an ADODB connection and settles the range
' from the arguments, the company year or a date dialog. It then offers the distinct parties that
' have replace-in or replace-out entries in that range through SK_FrmCusparty. The ticked parties
' and options are read back from that form and pushed as a new entry onto DispRecord at DispStack.
' Only after that does it call AS_ReplaceInOutBillCopyRegister_150911 with the same values and
' return the stack and record through retval11.
Imports ADODB

Partial Public Class EvneVex

    Function AS_ReplaceInOutBillCopyRegister_150911_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With Resume Next, any failing statement is skipped and execution continues, so a failed
        ' open or query does not stop the method.
        On Error Resume Next
        Dim AS1 As New clsPmsErrorLog
        Dim conn As New ADODB.Connection
        Dim rs As New ADODB.Recordset
        conn.Open(constring)
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_Cols(0)

        On Error Resume Next
        Dim bb As Object = myform

        cdt1 = cddt1
        cdt2 = cddt2
        Dim rs11 As ADODB.Recordset
        ' When UseReportDateUniv is False, the company row's yearfrom and yearto replace a range
        ' that is unset; otherwise only an unset range triggers the date dialog.
        If UseReportDateUniv = False Then
            Dim sqlstr As String

            rs11 = New ADODB.Recordset
            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            rs11.Open(sqlstr, conn, CursorTypeEnum.adOpenStatic)

            ' A Date left at its default compares equal to CDate("12:00:00 AM"), so an empty cddt1
            ' or cddt2 counts as no range given.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rs11.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs11.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rs11.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rs11.Close()

            ' A dialog result of 5 ends the method with no return value after closing the
            ' connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then conn.Close() : Exit Function

        Else
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then

                If Sk_CallDateDialog(constring, 0) = 5 Then conn.Close() : Exit Function
            End If

        End If

        Dim dat1 As String
        Dim dat2 As String
        Dim SqlStr1 As String
        Dim SqlStr2 As String
        Dim sqlstr3 As String


        ' The MM/dd/yyyy form matches the #…# date literals used in the queries below.
        dat1 = Format(cdt1, "MM/dd/yyyy")
        dat2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        If Not IsDate(cdt1) Then Exit Function
        If Not IsDate(cdt2) Then Exit Function

        ' Both tables are filtered by the same range, replacein on creditdate and replaceout on
        ' invdate. The LEFT JOIN keeps entries whose pcode has no party row, so those come back
        ' with empty names.
        SqlStr1 = ("SELECT  party.pname, party.pcode " + "FROM replacein LEFT JOIN party ON replacein.pcode = party.pcode " + "where replacein.creditdate between #" + Format(cdt1, "MM/dd/yyyy") + "# and #" + Format(cdt2, "MM/dd/yyyy") + "# " + "Union All " + "SELECT  party.pname, party.pcode " + "FROM replaceout LEFT JOIN party ON replaceout.pcode = party.pcode " + " where replaceout.invdate between #" + Format(cdt1, "MM/dd/yyyy") + "# and #" + Format(cdt2, "MM/dd/yyyy") + "#")

        ' DISTINCT collapses a party that appears in both tables, or many times, into one row
        ' sorted by name.
        sqlstr3 = "Select distinct pname,pcode from (" & SqlStr1 & ") order by pname"

        SqlStr2 = sqlstr3
        Dim Str3 As String

        Dim str1 As String = "PARTY NAME,CODE"

        Dim str2 As String = "3600"
        Dim str4 As String = "0"


        Str3 = "REPLACE IN,REPLACE OUT"
        Dim NewStringVar1 As String = ""
        Dim NewStringVar2 As String = "3600"
        Dim NewStringVar3 As String = "0"
        ' Str3 names the two report choices, whose ticks are later read from MSHFlexGrid2 rows 1
        ' and 2.
        Sk_LoadCusparty(SqlStr2, 0, str1, str2, str4, 1, conn _
                        , 1, "", "Group By Party", Str3, 1, NewStringVar1, NewStringVar2, NewStringVar3, 1 _
                        , conn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "" _
                        , 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            conn.Close()
            Exit Function
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
                Exit Function
            Else
                Dim reportoption As Integer
                Dim selectstring As String
                reportoption = 3
                Dim rejectparty As Boolean
                rejectparty = 0
                Dim K As Object
                '//Total Combo Start
                Dim ctnt As Integer
                ctnt = 0
                ' Row 0 is skipped, column 1 holds 1 for a ticked row, and column 3 supplies the
                ' code. For example, ticked rows with codes P1 and P7 give "P1,P7".
                For K = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K, 1) = 1 Then
                        If selectstring = "" Then
                            selectstring = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K, 3)
                        Else
                            selectstring = selectstring + "," + SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K, 3)
                        End If
                        ctnt = 1
                    End If
                Next K
                ' When nothing is ticked, every listed party is taken instead.
                If ctnt = 0 Then
                    For K = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If selectstring = "" Then
                            selectstring = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K, 3)
                        Else
                            selectstring = selectstring + "," + SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(K, 3)
                        End If
                    Next K
                End If
                '//Total Combo End
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                    reportoption = 3
                ElseIf SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 0 Then
                    reportoption = 1
                ElseIf SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(2, 1) = 1 Then
                    reportoption = 2
                End If

                ' Assigning 1 to the Boolean makes rejectparty True.
                If SK_FrmCusparty.Check1.Checked = True Then
                    rejectparty = 1
                End If
                If selectstring = "" Then
                    conn.Close()
                    Exit Function
                End If

                SK_FrmCusparty.Close()
                bb = Nothing
                If conn.State = 1 Then conn.Close()

                ' The stack counter is raised before writing, so the new entry occupies the next
                ' slot. Column 0 holds the menu title, "PMS" and 3 joined by "|", and columns 1 to
                ' 9 hold the report arguments.
                DispStack += 1
                DispRecord(DispStack, 0) = "REPLACEMENT REPORTS->BILL COPY" & "|" & "PMS" & "|" & 3

                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = CStr(cdt1)
                DispRecord(DispStack, 4) = CStr(cdt2)
                DispRecord(DispStack, 5) = dat1
                DispRecord(DispStack, 6) = dat2
                DispRecord(DispStack, 7) = selectstring
                DispRecord(DispStack, 8) = CStr(reportoption)
                DispRecord(DispStack, 9) = CStr(rejectparty)

                ' The report receives exactly the values just stored in DispRecord.
                AS_ReplaceInOutBillCopyRegister_150911(myform, constring, cdt1, cdt2, dat1, dat2, selectstring, reportoption, rejectparty, LoginOperator)


                ' retval11 is cleared before refilling, so the caller gets only keys "1" and "2",
                ' with the updated stack counter and the record array.
                retval11.Clear()
                retval11.Add("1", DispStack)
                retval11.Add("2", DispRecord)
                Return retval11

            End If

        End If

    End Function


End Class
