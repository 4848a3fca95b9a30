' Collects the options for a party credit-limit register through two passes of a shared selection
' dialog, then runs the report and records how to rebuild it. It first settles the reporting
' period, either from the company's financial year or from a date dialog. The first dialog pass
' reads tick marks for registered or unregistered parties, return inclusion, daily or monthly
' grouping and the amount basis, plus a credit limit. The second pass lists the matching parties
' and a summary or detail choice. The chosen values go into one row of the display record table,
' then into Sk_PartyCreditRegister_NOV2009, and the updated stack position and table are returned
' through retval11.
Partial Public Class EvneVex
    Public Function Sk_PartyCreditRegister_NOV2009_Main(ByVal myform As Object, _
ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As _
Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) _
        As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As _
        String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As _
Integer = 0) As Object
        ' Any runtime error after this point, such as a failed connection open or a missing grid
        ' cell, is skipped and execution continues with the next statement.
        On Error Resume Next

        Dim i As Object
        Dim objPmsErrorLog As New clsPmsErrorLog
        Dim con As New ADODB.Connection
        Dim rec As ADODB.Recordset
        Dim sql As String
        Dim cfrom As Date
        Dim headings As String
        Dim width As String
        Dim colalign As String
        Dim pStatus1 As Integer
        Dim pStatus2 As Integer
        Dim pSStatus1 As Integer
        Dim AmtType As Integer
        Dim pCode As String
        Dim CntrlHeading As String
        Dim pType1 As Integer
        Dim CreditLMT As Object
        Dim cnt As Integer
        Dim Fy1 As String
        Dim Fy2 As String
        Dim LoopType As Integer
        Dim ColAlen3 As Integer
        Dim ParamValues1 As String
        Dim ParamSql1 As String
        Dim ParamType1 As String
        Dim ParamSize1 As String
        Dim ParamValues2 As String
        Dim ParamSql2 As String
        Dim ParamType2 As String
        Dim ParamSize2 As String
        Dim ParamValues3 As String
        Dim ParamSql3 As String
        Dim ParamType3 As String
        Dim ParamSize3 As String
        Dim ParamExtra As String
        Dim Caption As String

        con.Open(constring)

        ' Empties the target form's grid, label and caption so no earlier report output stays
        ' visible while the options are chosen.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.label3.Text = ""
        myform.text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        ' Without the shared report dates, the company row supplies the financial year, and cfrom
        ' is set only in this branch. In the other branch it keeps the default Date value.
        If UseReportDateUniv = False Then
            rec = New ADODB.Recordset
            Dim FYsql As String
            FYsql = "SELECT yearfrom, yearto,prefix From company"
            rec.Open(FYsql, con, _
                         ADODB.CursorTypeEnum.adOpenStatic, _
                               ADODB.LockTypeEnum.adLockUnspecified)

            ' A date counts as missing when it is not a date or equals midnight, the default
            ' time-only value. Then yearfrom and yearto replace both dates.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or _
               IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rec.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rec.Fields("yearto").Value
                cdt1.AddDays(1)
                cfrom = rec.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If


            rec.Close()

            ' A dialog result of 5 ends the function before any report is built, and the
            ' connection is closed first.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                con.Close()
                Exit Function
            End If
        Else

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or _
               IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    con.Close()
                    Exit Function
                End If
            End If
        End If


        ' The period is turned into MM/dd/yyyy strings for the report call and the record row.
        Fy1 = Format(cdt1, "MM/dd/yyyy")
        Fy2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        LoopType = 1

        ' The first dialog pass shows REGISTER/UNREGISTER in its main grid and three option lists.
        ' Their answers come back in MSHFlexGrid2, 3 and 4, in the order the lists are passed.
        sql = "|SL|REGISTER, UNREGISTER"

        headings = "SELECT TYPE"

        colalign = "1"

        width = "2000"

        ParamValues1 = "|SL|INCLUDING SALES RETURN, INCLUDING TOUT RETURN"
        ParamSql1 = "SELECT TYPE"
        ParamType1 = "1"
        ParamSize1 = "3000"

        ParamValues2 = "DAILY,|SL|MONTHLY"
        ParamSql2 = "SELECT TYPE"
        ParamType2 = "1"
        ParamSize2 = "2000"

        ParamValues3 = "ON AMT,|SL| NET AMT,SALE AMT"
        ParamSql3 = "SELECT TYPE"
        ParamType3 = "1"
        ParamSize3 = "2000"

        Caption = "Select Invoice Type Daily / Monthly AMT"

        Sk_ModCusparty.Sk_LoadCusparty(sql, 1, headings, width, colalign, 1, con _
        , False, "CREDIT VALUE EXCEED FROM", "", ParamValues1, 1, ParamSql1, ParamSize1, ParamType1, 1, _
        con, ParamValues2, 1, ParamSql2, ParamSize2, ParamType2, 2, con, _
        ParamValues3, 1, ParamSql3, ParamSize3, ParamType3, 2, con, "", 0, 0, _
        0, 0, 0, 0, 0, False, Caption, _
        "", "", False)

        ' A ticked reject box means the user cancelled, so nothing is run.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            con.Close()
            Exit Function
        ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            Sk_ModCusparty.SK_FrmCusparty.Close()
            con.Close()
        Else
            ' And binds tighter than Or, so ticking both rows or neither gives 3 (all parties).
            ' Row 1 alone gives 1, and row 2 alone gives 2.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And _
               Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or _
               Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And _
               Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
                pSStatus1 = 3
            ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                pSStatus1 = 1
            ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                pSStatus1 = 2
            End If

            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 And _
               Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Or _
               Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 0 And _
               Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 0 Then
                pStatus1 = 3
            ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                pStatus1 = 1
            ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                pStatus1 = 2
            End If

            ' Row 1 maps to 1 and row 2 maps to 3. With neither ticked, pStatus2 stays 0.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
                pStatus2 = 1
            ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                pStatus2 = 3
            End If

            ' The three checks are independent, so the last ticked row wins. For example, rows 2
            ' and 3 ticked give AmtType 3 and "SALE AMT".
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.TextMatrix(1, 1) = 1 Then
                AmtType = 1
                CntrlHeading = "ON AMT"
            End If
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.TextMatrix(2, 1) = 1 Then
                AmtType = 2
                CntrlHeading = "NET AMT"
            End If
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.TextMatrix(3, 1) = 1 Then
                AmtType = 3
                CntrlHeading = "SALE AMT"
            End If

            ' Val reads the leading number of the text box. Blank or non-numeric text gives 0.
            CreditLMT = Val(Sk_ModCusparty.SK_FrmCusparty.Text1.Text)

            ' The same dialog form is reused for the party pass, so its four grids are cleared
            ' before it loads again.
            Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Clear()
            Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Clear()
            Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Clear()
            Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid4.Clear()

            ' pSStatus1 filters on bstno: 1 lists parties with a non-empty value, 2 lists empty or
            ' null ones, and any other value lists all parties.
            If pSStatus1 = 1 Then
                sql = "SELECT party.pname, party.pcode FROM party WHERE party.bstno <>'' ORDER BY PNAME"
            ElseIf pSStatus1 = 2 Then
                sql = "SELECT party.pname, party.pcode FROM party WHERE party.bstno ='' OR party.bstno IS NULL ORDER BY PNAME"
            Else : sql = "SELECT party.pname, party.pcode FROM party ORDER BY PNAME "
            End If

            headings = "PARTY NAME, PARTY CODE"

            width = "3000,1500"

            colalign = "1,1"

            ParamValues1 = "|SL|SUMMARY,DETAIL"
            ParamSql1 = "SELECT TYPE"
            ParamType1 = "1"
            ParamSize1 = "2000"

            Caption = "Select Party Wise Detail/Summary"

            Sk_ModCusparty.Sk_LoadCusparty(sql, 0, headings, width, _
            colalign, 1, con, False, "", "", ParamValues1, 1, _
            ParamSql1, ParamSize1, ParamType1, 2, con, "", 0 _
            , "", "", "", 0, Nothing, "", 0, "", "", "", 0, _
            Nothing, "", 0, 0, 0, 0, _
            0, 0, 0, False, Caption, _
            "", "", False)

            If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
                con.Close()
                Exit Function
            End If

            cnt = 0

            ' A grid with only its header row means no party matched, so the function ends.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                con.Close()
                Exit Function
            End If

            ' Each ticked row adds its column 3 code to a comma list. For example, ticked rows
            ' with codes P1 and P7 give "P1,P7", with cnt and ColAlen3 both 2.
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If pCode = "" Then
                        pCode = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix _
                                    (i, 3)
                    Else
                        pCode = pCode & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix _
                                    (i, 3)
                    End If
                    ColAlen3 = ColAlen3 + 1
                    cnt = cnt + 1
                End If
            Next

            ' When no party is ticked, every listed party's code is used instead, so an empty
            ' choice means all parties.
            If cnt = 0 Then
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If pCode = "" Then
                        pCode = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix _
                        (i, 3)
                    Else
                        pCode = pCode & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix _
                                (i, 3)
                    End If
                    ColAlen3 = ColAlen3 + 1
                Next
            End If

            ' Row 1 (SUMMARY) gives pType1 1 and row 2 (DETAIL) gives 2. If neither is ticked, it
            ' stays 0.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = _
                                                        1 Then
                pType1 = 1
            ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix _
                            (2, 1) = 1 Then
                pType1 = 2
            End If

            Sk_ModCusparty.SK_FrmCusparty.Close()

            ' DispStack is a local copy, so the new position reaches the caller only through
            ' retval11. DispRecord is an array reference, so the row written below is visible to
            ' the caller directly.
            DispStack = DispStack + 1

            ' Columns 0 to 16 hold a tag plus every value passed to the report, which is enough to
            ' run the same report again from this row.
            DispRecord(DispStack, 0) = "CREDIT NOTE REGISTER PARTY" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = Fy1
            DispRecord(DispStack, 4) = Fy2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(pSStatus1)
            DispRecord(DispStack, 8) = CStr(pStatus1)
            DispRecord(DispStack, 9) = CStr(pStatus2)
            DispRecord(DispStack, 10) = CStr(AmtType)
            DispRecord(DispStack, 11) = CntrlHeading
            DispRecord(DispStack, 12) = CStr(CreditLMT)
            DispRecord(DispStack, 13) = pCode
            DispRecord(DispStack, 14) = CStr(pType1)
            DispRecord(DispStack, 15) = CStr(LoopType)
            DispRecord(DispStack, 16) = CStr(cfrom)
            ' The report is built from the same values just stored, in the same order as the
            ' record columns plus the operator and menu arguments.
            Sk_PartyCreditRegister_NOV2009(myform, constring, Fy1, _
            Fy2, cdt1, cdt2, pSStatus1, pStatus1, pStatus2, AmtType, _
            CntrlHeading, CreditLMT, pCode, pType1, LoopType, _
            cfrom, LoginOperator, RptMenuPath, RptLegend, letterformat)

            ' Key "1" carries the new stack position and key "2" carries the record table, and the
            ' caller reads them back by these keys.
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            con.Close()
            Return retval11
        End If
    End Function
End Class
