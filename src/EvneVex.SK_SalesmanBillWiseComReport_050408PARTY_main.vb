' Runs the party-wise salesman commission report. It opens an ADODB connection, settles a date
' range in the shared cdt1/cdt2 fields, and reads one setting from the parameter table. It then
' fills the SK_FrmCusparty selection form with invoice types, salesman names and commission
' account groups, and turns the ticked rows into code lists. Those values are pushed onto the
' caller's display stack and handed to SK_SalesmanBillWiseComReport_050408PARTY_Original10102020.
' A cancel, an empty list or a date dialog result of 5 jumps to Debugging, which closes the
' connection and returns Nothing. Otherwise the shared retval11 collection is returned with the
' new stack index and record array.
Partial Public Class EvneVex

    Public Function SK_SalesmanBillWiseComReport_050408PARTY_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal D_pwd As String = "", Optional ByVal WArea1 As String = "", Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0) As Object
        ' Any runtime error is skipped and execution moves to the next line, so a failed query or
        ' an empty recordset does not stop the report. Later values may then be left at their
        ' defaults.
        On Error Resume Next

        Dim D2, DemoMode As Object
        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection

        cn.Open(constring)
        ' Clears the target form's grid, label and caption before the selection form is shown, so
        ' a cancelled run leaves them blank.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        Dim pSelectQuery As String, pSelectQuery1, pSelectQuery2, pSelectQuery3, pSelectQuery4, pSelectQueryListTitle As String
        Dim pSelectQueryNo As String, pSelectQueryListTitleNo As String, UndName, UndInpQuery1, UndInpQuery2, UndInpQuery3 As String
        Dim ReportFlag As Integer = 0
        Dim filename As String

        ' cdt1 and cdt2 are not declared in this method, so the class holds the range and the date
        ' dialog can work on it.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim salesrs, salerate, smrs, comrs, servivoccus, comservivoccus As ADODB.Recordset
        Dim twtno As String
        Dim rs As ADODB.Recordset
        Dim D3 As String
        Dim searchlike, SInv, Eacno As String
        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            pSelectQuery = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(pSelectQuery, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' An unset Date converts to the string "12:00:00 AM", so this test catches either
            ' bound being missing. The company's financial year from yearfrom and yearto is then
            ' used.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim cddt11 As Date = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' The dialog is shown on both paths; only a result of 5 leaves the method.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                GoTo Debugging
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    GoTo Debugging
                End If
            End If
        End If
        ' The dates are formatted month first because they go inside #...# date literals in the
        ' SQL text below.
        SInv = Format(cdt1, "MM/dd/yyyy")
        D3 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim adminrs As New ADODB.Recordset

        pSelectQuery = "SELECT parameter.* FROM parameter"
        adminrs = Nothing
        adminrs = New ADODB.Recordset
        adminrs.Open(pSelectQuery, cn, ADODB.CursorTypeEnum.adOpenStatic)
        If adminrs.RecordCount > 0 Then adminrs.MoveFirst()
        ' Only the first parameter row is read. A value of 2 means the salesman is taken from the
        ' detail lines rather than from the invoice header.
        Dim salesrptform As Integer = adminrs.Fields("salespersonshow").Value

        Dim strCusname, strRECtype, strRECtext, strRECval, strRECtabindx As String
        strCusname = "|SL|SALE, TRANSFEROUT"
        strRECtype = "SELECT TYPE"
        strRECtext = "3000"
        strRECval = "1"
        Dim strsearchitem, strsearchlist As String
        ' Each branch unions sales and transfers out, so a salesman appears once even when he has
        ' both kinds of invoice in the range.
        If salesrptform = 2 Then
            strsearchitem = "Select Distinct Party.Pname As Name From (Saledetail Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Sale.Invdate Between #" & SInv & "# And #" & D3 & "# UNION Select Distinct Party.Pname As Name From (TransferoutDETAIL Inner join Party On TransferoutDETAIL.Salespersonno = Party.Pcode) INNER JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO Where Transferout.Invdate Between #" & SInv & "# And #" & D3 & "# Order By Name"
        Else
            strsearchitem = "Select Distinct Party.Pname As Name From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" & SInv & "# And #" & D3 & "# UNION Select Distinct Party.Pname As Name From Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" & SInv & "# And #" & D3 & "# Order By Name"
        End If
        Dim strparamT, strparamS, strparamN, strparamrs As String
        strparamT = "SELECT PARTY"
        strparamS = "4000"
        strparamN = "1"
        strparamrs = "|SL|ON SALE, ON COLLECTION"

        Dim strCtypeT, strCtypeS, strCtypeN, strCtyperec, strCtyperectext, strCtyperecval As String

        strCtypeT = "SELECT TYPE"
        strCtypeS = "4000"
        strCtypeN = "1"

        ' Only account groups that have at least one commission entry are offered.
        Dim searchlistgrp As String = "SELECT DISTINCT groupaccount.groupname, groupaccount.groupaccno FROM groupaccount INNER JOIN CoMMission ON groupaccount.groupaccno = CoMMission.AcGroup ORDER BY groupaccount.groupname"
        Dim strparamGT, strparamGS, strparamGN As String
        strparamGT = "SELECT GROUP,GROUP NO"
        strparamGS = "3000,1000"
        strparamGN = "1,1"
        ' The three queries and their column titles, widths and flags fill the selection form,
        ' whose grids are read below.
        Sk_LoadCusparty(strCusname, 1, strRECtype, strRECtext, strRECval, 1, cn, 0, "", "", strsearchitem, 0, strparamT, strparamS, strparamN, 1, cn, searchlistgrp, 0, strparamGT, _
                                strparamGS, strparamGN, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type SalesMan Party Wise", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo Debugging
        Else
            Dim toption As Integer, partycodestring2 As String, tcheck As Integer, smcodestring2 As String
            Dim taction, CusFlag, SMFlag, tcheckaction, tgrid2, tcheck1 As Object
            ' Rows 1 and 2 of the first grid are the two invoice types. Both ticked or both clear
            ' gives option 3, and a single ticked row gives 1 or 2.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
                toption = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                toption = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                toption = 2
            End If

            Dim i As Object, cflag As Integer
            cflag = 0

            ' A grid holding only its header row means there is nothing to report, so the method
            ' leaves.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                GoTo Debugging
            Else
                ' Ticked rows add their column 2 code in quotes for use in an SQL IN list. For
                ' example, ticking the codes A and B gives 'A','B'.
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                        If partycodestring2 = "" Then
                            partycodestring2 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                        Else
                            partycodestring2 = partycodestring2 & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                        End If
                        tcheck = tcheck + 1
                        cflag = cflag + 1
                    End If
                Next
            End If
            ' When nothing is ticked, every listed row is included, so no selection means all.
            If cflag = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If partycodestring2 = "" Then
                        partycodestring2 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                    Else
                        partycodestring2 = partycodestring2 & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                    End If
                    tcheck = tcheck + 1
                Next
            End If
            cflag = 0
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                GoTo Debugging
            Else
                ' Salesman codes come from column 3 and are joined without quotes.
                For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 1) = 1 Then
                        If smcodestring2 = "" Then
                            smcodestring2 = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 3)
                        Else
                            smcodestring2 = smcodestring2 & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 3)
                        End If
                        tcheck = tcheck + 1
                        cflag = cflag + 1
                    End If
                Next
            End If
            ' As with the first grid, no ticks selects every row.
            If cflag = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If smcodestring2 = "" Then
                        smcodestring2 = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 3)
                    Else
                        smcodestring2 = smcodestring2 & "," & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 3)
                    End If
                    tcheck = tcheck + 1
                Next
            End If
            SK_FrmCusparty.Close()
            ' DispStack is passed ByVal, so the caller's variable does not change; the new index
            ' reaches the caller only through the returned collection. DispRecord is an array, so
            ' the rows written here are seen by the caller.
            DispStack = DispStack + 1
            ' Slot 0 carries the report title plus the "|PMS|" marker and 5, and slots 1 to 11
            ' mirror the arguments of the report call below, so the run can be replayed from the
            ' stack.
            DispRecord(DispStack, 0) = "COMMISSION REPORT PARTY WISE" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = SInv
            DispRecord(DispStack, 4) = D3
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(toption)
            DispRecord(DispStack, 8) = partycodestring2
            DispRecord(DispStack, 9) = CStr(tcheck1)
            DispRecord(DispStack, 10) = CStr(salesrptform)
            DispRecord(DispStack, 11) = smcodestring2

            SK_SalesmanBillWiseComReport_050408PARTY_Original10102020(myform, constring, SInv, D3, cdt1, cdt2, toption, partycodestring2, tcheck1, salesrptform, smcodestring2, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
        End If
        ' retval11 is a shared field, so each call replaces what an earlier call returned.
        retval11.Clear()
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn.Close()
        Return retval11
' Reached by every early exit. No Return follows, so the function gives back Nothing and the
' caller's stack stays unchanged.
Debugging:
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()

    End Function

End Class
