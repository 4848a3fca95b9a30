' Gathers a date range and selection filters for a contribution report that compares headquarters,
' companies and invoice types, then records the choices and passes them to AS_PrepairReport. The
' method opens an ADODB connection and settles the class-level cdt1 and cdt2 dates, taken either
' from the company year or from Sk_CallDateDialog. It then calls Sk_LoadCusparty to show a
' selection form and reads the three grids on SK_FrmCusparty back into comma-separated code lists.
' One new row of DispRecord stores every input, and retval11 returns the new stack count together
' with the record array.
Partial Public Class EvneVex
    Public Function AS_ContributionAnalysisPartyVsCompany_Report_121211_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With On Error Resume Next, any failing statement is skipped and execution continues at
        ' the next line, so a missing company row or grid cell leaves a value empty instead of
        ' raising an error.
        On Error Resume Next

        Dim k As New clsPmsErrorLog
        Dim readt As New ADODB.Connection
        readt.Open(constring)

        ' The target grid and title are cleared first, so no earlier report stays visible while
        ' options are being chosen.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""

        myform.text = ""
        Dim l, pasted As String
        Dim i As Integer
        Dim str5 As String
        Dim ll, ll1, ll3 As String

        With myform
            .Label3.Text = ""
            .Text = "Contribution Report Total Monthl Company Party "

            cdt1 = cddt1
            cdt2 = cddt2
            ' If the caller does not force a report date, and either incoming date is not a date
            ' or is the bare midnight value an unset Date shows, the company table's yearfrom and
            ' yearto become the range.
            If UseReportDateUniv = False Then

                Dim m As New ADODB.Recordset

                l = "SELECT yearfrom, yearto,prefix From company"

                m.Open(l, readt, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If (IsDate(cdt1) = False) Or (cdt1 = "12:00:00 AM") Or (IsDate(cdt2) = False) Or (cdt2 = "12:00:00 AM") Then
                    cdt1 = m.Fields.Item("yearfrom").Value
                    cdt1.AddDays(-1)
                    cdt2 = m.Fields.Item("yearto").Value
                    cdt1.AddDays(+1)
                    Dim RDATE1 As Date
                    RDATE1 = m.Fields.Item("yearfrom").Value
                    cdt1.AddDays(-1)
                Else
                    cdt1 = cddt1
                    cdt2 = cddt2
                End If
                m.Close()

                ' A result of 5 from Sk_CallDateDialog ends the method with no report, and the
                ' connection is closed first.
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    readt.Close()
                    Exit Function
                End If

            Else
                ' This is the same empty-date test as above, but on this path only the dialog can
                ' supply the dates.
                If (IsDate(cdt1) = False) Or (cdt1 = "12:00:00 AM") Or (IsDate(cdt2) = False) Or (cdt2 = "12:00:00 AM") Then
                    If Sk_CallDateDialog(constring, 0) = 5 Then
                        readt.Close()
                        Exit Function
                    End If
                End If
            End If

            Dim strt3, strt4, strt5, strt6, strt7, strt8, strt9, strt10, strt11 As String
            ' These month/day/year strings are passed to AS_PrepairReport and stored in DispRecord
            ' columns 5 and 6, next to the raw dates in columns 3 and 4.
            strt3 = Format(cdt1, "MM/dd/yyyy")
            strt4 = Format(cdt2, "MM/dd/yyyy")
            cddt1 = cdt1
            cddt2 = cdt2
            If IsDate(cdt1) = False Then
                Exit Function
            End If
            If IsDate(cdt2) = False Then
                Exit Function
            End If

            ' The union adds one 'BLANK' headquarters row with number 0, which is sorted by name
            ' among the real districts.
            l = "select districtname,districtno from (Select districtname, districtno from district union select 'BLANK' AS districtname,0 as districtno from district) order by districtname"

            ' Each strt triple gives the column captions and two settings for one grid in
            ' Sk_LoadCusparty, and strt11 supplies the SL and TOUT invoice types for the third
            ' grid.
            strt5 = "HQtr NAME,CODE"
            strt6 = "3600"
            strt7 = "0"

            ' Only parties whose accounttype is 2 are offered in the company grid.
            pasted = "select pname,pcode from party where accounttype=2 order by pname"
            strt8 = "COMPANY NAME,CODE"
            strt9 = "3600"
            strt10 = "0"

            strt11 = "|SL|SALE,TOUT"
            str5 = 3600

            Dim LoadYearTo, RecCheck As String
            Dim ltypeindex As Integer
            Dim strCaption As String
            strCaption = "Select HQtr / Company / Invoice Type"

            Sk_LoadCusparty(l, 0, strt5, strt6, strt7, 1, readt, 0, "", "", pasted, 0, strt8, strt9, strt10, 1, readt, strt11, 1, RecCheck, str5, LoadYearTo, 1, readt, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, strCaption, "", "", False)

            ' When the form's cbCheckReject box is checked, the method stops and the connection is
            ' closed.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                readt.Close()
                Exit Function
            Else

                If SK_FrmCusparty.MSHFlexGrid1.Rows = -1 Then
                    Exit Function
                End If

                Dim flag As Double = 0
                ' ll collects column 3 of each headquarters row whose column 1 is 1, and flag
                ' records whether any row was ticked. For example, ticked rows with codes 4 and 7
                ' give "4,7".
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                        If ll = "" Then
                            ll = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                        Else
                            ll = ll & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                        End If
                        flag = 1
                    End If
                Next
                ' If no row is ticked, every row's code is used, so an empty selection covers all
                ' headquarters, including the BLANK row.
                If flag = 0 Then
                    For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If ll = "" Then
                            ll = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                        Else
                            ll = ll & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                        End If
                    Next
                End If

                ' The company grid follows the same rule and builds ll1 from column 3.
                flag = 0
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                        If ll1 = "" Then
                            ll1 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                        Else
                            ll1 = ll1 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                        End If
                        flag = 1
                    End If
                Next
                If flag = 0 Then
                    For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        If ll1 = "" Then
                            ll1 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                        Else
                            ll1 = ll1 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                        End If
                    Next
                End If

                ' ll3 repeats the company pass using column 2, so it lists the same rows in the
                ' same order as ll1.
                flag = 0
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                        If ll3 = "" Then
                            ll3 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2)
                        Else
                            ll3 = ll3 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2)
                        End If
                        flag = 1
                    End If
                Next
                If flag = 0 Then
                    For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        If ll3 = "" Then
                            ll3 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2)
                        Else
                            ll3 = ll3 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2)
                        End If
                    Next
                End If

                ' Invoice type 1 means only the first row is ticked, and 2 means only the second.
                ' Both, neither or any other cell value gives 3.
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 0 Then
                    ltypeindex = 1
                ElseIf SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                    ltypeindex = 2
                Else
                    ltypeindex = 3
                End If
            End If
            SK_FrmCusparty.Close()

            ' The stack pointer moves up one, and that row stores the title tag, form, connection
            ' string, both date forms, the three lists and the type index.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Contribution Report Total Monthl Company Party|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = strt3
            DispRecord(DispStack, 6) = strt4
            DispRecord(DispStack, 7) = ll
            DispRecord(DispStack, 8) = ll1
            DispRecord(DispStack, 9) = ll3
            DispRecord(DispStack, 10) = CStr(ltypeindex)
            ' The report runs only after its inputs have been stored in DispRecord.
            AS_PrepairReport(myform, constring, cdt1, cdt2, strt3, strt4, ll, ll1, ll3, ltypeindex, LoginOperator)
        End With

        ' DispStack is passed by value, so the caller gets the new count only through key "1" of
        ' this collection, and key "2" carries the record array.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        readt.Close()
        Return retval11
    End Function

End Class
