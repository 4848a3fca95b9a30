' Gathers a date range and several filter choices through two passes of a shared selection dialog,
' then passes them to one of two party-wise commission report routines. The dates come from the
' arguments, the company year or a date dialog, and are formatted for the queries. The first
' dialog pass yields a transaction type (sale, transfer or both), a commission group and a zone
' list. These are used to build the name queries for the second pass, which yields the chosen
' names, the second list's names and a percentage. State is shared through the dialog form's
' grids, which must be read right after each Sk_LoadCusparty call, and through the outer cdt1,
' cdt2 and ADOStrcnn variables; any cancel or empty list closes the connection and exits without a
' report.
Partial Public Class EvneVex
    Function SK_SalesCoMMissionPartyWise_Main_g160318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal P_Qtype As Long = 0, Optional ByVal LetterFormat As Integer = 0)
        ' Errors never stop this function: a failing statement is skipped and later lines run with
        ' whatever values the variables still hold.
        On Error Resume Next

        Dim ChkAcGroup As String
        Dim Rstemp As ADODB.Recordset
        Dim Cnnstr As New ADODB.Connection


        Dim aa1 As Date
        Dim cfrom As String
        Dim cto As String
        Dim ch, i, Choice, chkcount As Integer
        Dim Tdsper As Double
        Dim ChkChoice As String

        Dim RsCompany As Object
        Dim Qury As String
        Dim SalespersonShow As String 'COMMISSION ON SALESPERSON/PARTY
        '28012015
        Dim SmStr, SmStr1, ReffByStr, ReffByStr1, PtStr, PtStr1 As String
        Dim AcGroupStr As String
        Dim SmAcc, ReffbyAcc, PtAcc, ReffByAcc2, SmAcc2, PtAcc2 As String
        Dim ChkBySalesPerson As String
        Dim TransferoutStr As Object
        Dim TdsStr As String

        Dim QUERY1, UnionStr As String
        Dim ZOneFilter As String

        ' ADOStrcnn is not declared here, so this assignment changes state shared with other code
        ' in the class.
        ADOStrcnn = constring
        Cnnstr.Open(constring)

        ' Empties the caller's grid so that no rows from an earlier report stay visible.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)

        ' Clears the dialog grids so the TextMatrix reads below see only this run's selections.
        Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Clear()
        Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Clear()
        cdt1 = cddt1
        cdt2 = cddt2
        ' When UseReportDateUniv is False, the date dialog is always shown, and blank dates first
        ' fall back to the company's yearfrom and yearto. When it is True, the dialog appears only
        ' if a date is blank. In both paths a return of 5 closes the connection and ends the run.
        If UseReportDateUniv = False Then
            Rstemp = New ADODB.Recordset
            Qury = "SELECT yearfrom, yearto,prefix From company"
            Rstemp.Open(Qury, Cnnstr, ADODB.CursorTypeEnum.adOpenStatic)
            ' An unset Date equals the default midnight value, so comparing it with "12:00:00 AM"
            ' detects a missing date as well as IsDate does.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = Rstemp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = Rstemp.Fields("yearto").Value
                cdt1.AddDays(1)
                aa1 = Rstemp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Rstemp.Close()
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then Cnnstr.Close() : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then Cnnstr.Close() : Exit Function
            End If
        End If
        ' Dates are written month first because the queries embed them between # delimiters; for
        ' example, 1 April 2015 becomes #04/01/2015#.
        cfrom = Format(cdt1, "MM/dd/yyyy")
        cto = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2


        ' Sets up the first dialog pass. The first list offers SALE and TRANSFEROUT as rows 1 and
        ' 2 of MSHFlexGrid1, and the second offers commission types read back from MSHFlexGrid2.
        ' The group query lists only account groups that have a CoMMission row.
        SmStr = "|SL|SALE, TRANSFEROUT"
        SmStr1 = "SELECT TYPE"
        SmAcc = "3000"
        SmAcc2 = "1"

        ReffByStr = "|SL|SALESMAN COMMISSION, PARTY COMMISSION"
        ReffByStr1 = "SELECT TYPE"
        ReffbyAcc = "3000"
        ReffByAcc2 = "1"

        AcGroupStr = "SELECT DISTINCT groupaccount.groupname, groupaccount.groupaccno FROM groupaccount INNER JOIN CoMMission ON groupaccount.groupaccno = CoMMission.AcGroup ORDER BY groupaccount.groupname"
        PtStr1 = "SELECT GROUP,GROUP NO"
        PtAcc = "3000,1000"
        PtAcc2 = "1,1"
        Sk_ModCusparty.Sk_LoadCusparty(SmStr, 1, SmStr1, SmAcc, SmAcc2, 1, Cnnstr, 0, "", "", ReffByStr, 1, RsCompany, ReffbyAcc, ReffByAcc2, 2, Cnnstr, AcGroupStr, 0, PtStr1, PtAcc, PtAcc2, 1, Cnnstr, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            Cnnstr.Close()
            Exit Function
        Else
            ' Checking both types or neither gives CHOICE 3 (both), only SALE gives 1, and only
            ' TRANSFEROUT gives 2. For example, row 1 = 1 and row 2 = 0 selects 1; the grid text
            ' "1" is converted for the numeric comparison.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
                CHOICE = 3
            ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                CHOICE = 1
            ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                CHOICE = 2
            End If
            ' Only one group is kept: row 1 wins if both rows are checked. If neither is checked,
            ' ChkAcGroup stays empty and none of the group branches below match.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                ChkAcGroup = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 2)
            ElseIf Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                ChkAcGroup = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 2)
            End If
            ch = 0
            ' A grid with one row holds only its header, so there is nothing to choose and the run
            ' ends.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                Cnnstr.Close()
                Exit Function
            Else
                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1

                    If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1) = 1 Then
                        If ZOneFilter = "" Then
                            ZOneFilter = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                        Else
                            ZOneFilter = ZOneFilter & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                        End If
                        chkcount = chkcount + 1
                        ch = ch + 1
                    End If
                Next i
                If ch = 0 Then
                    For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                        If ZOneFilter = "" Then
                            ZOneFilter = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                        Else
                            ZOneFilter = ZOneFilter & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                        End If
                        chkcount = chkcount + 1
                    Next i
                End If
            End If

            ' The first row of the parameter table decides, through salespersonshow, where the
            ' salesperson comes from.
            Rstemp = New ADODB.Recordset
            Qury = "SELECT parameter.* FROM parameter"
            Rstemp.Open(Qury, Cnnstr, ADODB.CursorTypeEnum.adOpenStatic)
            If Rstemp.RecordCount > 0 Then
                Rstemp.MoveFirst()
            End If
            SalespersonShow = Rstemp.Fields("salespersonshow").Value
            ' A value of 2 takes the salesperson from SaleDETAIL and TransferoutDETAIL lines
            ' rather than the Sale and Transferout headers. Only the SALESMAN COMMISSION branch
            ' differs between the two arms; the REFBY and PARTY branches are identical.
            If SalespersonShow = 2 Then
                If ChkAcGroup = "SALESMAN COMMISSION" Then
                    ' Each branch reuses SmStr and ReffByStr, which earlier held dialog lists, to
                    ' hold SQL. Qury is a base query filtered on Val(Sale.Pcode), SmStr lists
                    ' names from sales in the date range, and ReffByStr lists names from transfers
                    ' in the date range. Every query aliases its column as Name so the UNION below
                    ' can order by it.
                    Qury = "Select Distinct Party.Pname As Name" & " From " & "(" & "SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)" & "INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO Where Val(Sale.Pcode) = '0'"
                    SmStr = "Select Distinct Party.Pname As Name" & " From " & "(SaleDETAIL Inner join Party On SaleDETAIL.Salespersonno = Party.Pcode)" & "INNER JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO" & " " & " Where Sale.Invdate Between #" & cfrom & "# And #" & cto & "#"

                    ReffByStr = "Select Distinct Party.Pname As Name" & " From " & "(TransferoutDETAIL Inner join Party On TransferoutDETAIL.Salespersonno = Party.Pcode)" & "INNER JOIN TRANSFEROUT ON TRANSFEROUT.INVNO=TRANSFEROUTDETAIL.INVNO Where Transferout.Invdate Between #" & cfrom & "# And #" & cto & "#"
                ElseIf ChkAcGroup = "REFBY COMMISSION" Then
                    Qury = "Select Distinct Doctor.Pname As Name" & " From " & "Sale Inner join doctor On Sale.doctorno = doctor.sno Where Val(Sale.Pcode) = '0'"
                    SmStr = "Select Distinct Doctor.Pname As Name" & " From " & "Sale Inner join doctor On Sale.doctorno = doctor.sno Where Sale.Invdate Between #" & cfrom & "# And #" & cto & "#"
                    ReffByStr = "Select Distinct Doctor.Pname As Name" & " From " & "Transferout Inner join doctor On Transferout.doctorno = doctor.sno Where Transferout.Invdate Between #" & cfrom & "# And #" & cto & "#"
                ElseIf ChkAcGroup = "PARTY COMMISSION" Then
                    Qury = "Select Distinct Party.Pname As Name" & " From " & "Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
                    SmStr = "Select Distinct Party.Pname As Name" & " From " & "Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & cfrom & "# And #" & cto & "#"
                    ReffByStr = "Select Distinct Party.Pname As Name" & " From " & "Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & cfrom & "# And #" & cto & "#"
                End If
            Else
                If ChkAcGroup = "SALESMAN COMMISSION" Then
                    Qury = "Select Distinct Party.Pname As Name From Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Val(Sale.Pcode) = '0'"
                    SmStr = "Select Distinct Party.Pname As Name" & " From " & "Sale Inner join Party On Sale.Salespersonno = Party.Pcode Where Sale.Invdate Between #" & cfrom & "# And #" & cto & "#"
                    ReffByStr = "Select Distinct Party.Pname As Name" & " From " & "Transferout Inner join Party On Transferout.Salespersonno = Party.Pcode Where Transferout.Invdate Between #" & cfrom & "# And #" & cto & "#"
                ElseIf ChkAcGroup = "REFBY COMMISSION" Then
                    Qury = "Select Distinct Doctor.Pname As Name" & " From " & "Sale Inner join doctor On Sale.doctorno = doctor.sno Where Val(Sale.Pcode) = '0'"
                    SmStr = "Select Distinct Doctor.Pname As Name" & " From " & "Sale Inner join doctor On Sale.doctorno = doctor.sno Where Sale.Invdate Between #" & cfrom & "# And #" & cto & "#"
                    ReffByStr = "Select Distinct Doctor.Pname As Name" & " From " & "Transferout Inner join doctor On Transferout.doctorno = doctor.sno Where Transferout.Invdate Between #" & cfrom & "# And #" & cto & "#"
                ElseIf ChkAcGroup = "PARTY COMMISSION" Then
                    Qury = "Select Distinct Party.Pname As Name" & " From " & "Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
                    SmStr = "Select Distinct Party.Pname As Name" & " From " & "Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & cfrom & "# And #" & cto & "#"
                    ReffByStr = "Select Distinct Party.Pname As Name" & " From " & "Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & cfrom & "# And #" & cto & "#"
                End If
            End If
            ' The second list always lists parties joined through Pcode, whatever commission group
            ' was chosen.
            ChkBySalesPerson = "Select Distinct Party.Pname As Name" & " From " & "Sale Inner join Party On Sale.Pcode = Party.Pcode Where Val(Sale.Pcode) = '0'"
            AcGroupStr = "Select Distinct Party.Pname As Name" & " From Sale Inner join Party On Sale.Pcode = Party.Pcode Where Sale.Invdate Between #" & cfrom & "# And #" & cto & "#"
            TransferoutStr = "Select Distinct Party.Pname As Name" & " From Transferout Inner join Party On Transferout.Pcode = Party.Pcode Where Transferout.Invdate Between #" & cfrom & "# And #" & cto & "#"


            ' CHOICE decides which date-ranged queries join the base query. UNION drops names that
            ' appear in more than one part. For example, CHOICE 3 gives base ∪ sales ∪ transfers
            ' for both lists, each ordered by Name.
            If CHOICE = 1 Then
                QUERY1 = Qury & " UNION " & SmStr & " Order By Name"
                UnionStr = ChkBySalesPerson & " UNION " & AcGroupStr & " Order By Name"
            ElseIf CHOICE = 2 Then
                QUERY1 = Qury & " UNION " & ReffByStr & " Order By Name"
                UnionStr = ChkBySalesPerson & " UNION " & TransferoutStr & " Order By Name"
            ElseIf CHOICE = 3 Then
                QUERY1 = Qury & " union " & SmStr & " UNION " & ReffByStr & " Order By Name"
                UnionStr = ChkBySalesPerson & " union " & AcGroupStr & " UNION " & TransferoutStr & " Order By Name"
            End If
            Sk_ModCusparty.Sk_LoadCusparty(QUERY1, 0, SmStr1, SmAcc, SmAcc2, 1, Cnnstr, 0, "TDS DEDUCTION %", "", UnionStr, 0, RsCompany, ReffbyAcc, ReffByAcc2, 1, Cnnstr, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
            If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
                Cnnstr.Close()
                Exit Function
            Else
                ch = 0
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                    Cnnstr.Close()
                    Exit Function
                Else
                    ' Builds a comma-separated list of single-quoted names. Each embedded quote is
                    ' doubled, so the names A and B'C give 'A','B''C' and the literals stay well
                    ' formed inside SQL.
                    For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                            If TdsStr = "" Then
                                TdsStr = "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                            Else
                                TdsStr = TdsStr & ",'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                            End If
                            chkcount = chkcount + 1
                            ch = ch + 1
                        End If
                    Next i
                    If ch = 0 Then
                        For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                            If TdsStr = "" Then
                                TdsStr = "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                            Else
                                TdsStr = TdsStr & ",'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2), "'", "''") & "'"
                            End If
                            chkcount = chkcount + 1
                        Next i
                    End If
                End If
                ch = 0
                ' Same collection rule as above, applied to the second list's names, which go into
                ' PtStr.
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                    Cnnstr.Close()
                    Exit Function
                Else
                    For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                        If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                            If PtStr = "" Then
                                PtStr = "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                            Else
                                PtStr = PtStr & ",'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                            End If
                            chkcount = chkcount + 1
                            ch = ch + 1
                        End If
                    Next i
                    If ch = 0 Then
                        For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                            If PtStr = "" Then
                                PtStr = "'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                            Else
                                PtStr = PtStr & ",'" & Replace(Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 2), "'", "''") & "'"
                            End If
                            chkcount = chkcount + 1

                        Next i
                    End If
                End If
                ' A report needs at least one name from the first list; without one the run ends
                ' here.
                If TdsStr = "" Then
                    Cnnstr.Close()
                    Exit Function
                End If

                ' Val reads the leading number and gives 0 for non-numeric text; for example,
                ' "10.5%" becomes 10.5.
                Tdsper = Val(Sk_ModCusparty.SK_FrmCusparty.Text1.Text)
                ' The result of this level dialog is only passed through to the report routine as
                ' ChkChoice.
                ChkChoice = NK_CHECK_LEVEL_DIALOG(constring)

                ' The connection is closed before the report runs; the report routines receive
                ' constring, not this connection.
                Cnnstr.Close()

                ' Pushes this run's settings onto the DispRecord stack: the title, form,
                ' connection string, formatted and raw dates, choice, group, name lists and
                ' percentage go in columns 0 to 11. DispRecord must therefore have a row at
                ' DispStack + 1 and at least 12 columns.
                DispStack = DispStack + 1
                DispRecord(DispStack, 0) = "COMMISSION REPORT PRODUCT WISE"
                DispRecord(DispStack, 1) = myform
                DispRecord(DispStack, 2) = constring
                DispRecord(DispStack, 3) = cfrom
                DispRecord(DispStack, 4) = cto
                DispRecord(DispStack, 5) = CStr(cdt1)
                DispRecord(DispStack, 6) = CStr(cdt2)
                DispRecord(DispStack, 7) = CStr(CHOICE)
                DispRecord(DispStack, 8) = ChkAcGroup
                DispRecord(DispStack, 9) = TdsStr
                DispRecord(DispStack, 10) = PtStr
                DispRecord(DispStack, 11) = CStr(Tdsper)
                ' SALESMAN COMMISSION goes to the SK_ routine, and every other group, including an
                ' empty one, goes to the NK_ routine. Both receive identical arguments, including
                ' the zone list and the salespersonshow setting.
                If ChkAcGroup = "SALESMAN COMMISSION" Then
                    SK_SalesCoMMissionPartyWise_g160318(myform, constring, cfrom, cto, cdt1, cdt2, CHOICE, ChkAcGroup, TdsStr, PtStr, Tdsper, P_Qtype, ChkChoice, SalespersonShow, ZOneFilter, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
                Else
                    NK_SalesCoMMissionPartyWise_201114_g160318(myform, constring, cfrom, cto, cdt1, cdt2, CHOICE, ChkAcGroup, TdsStr, PtStr, Tdsper, P_Qtype, ChkChoice, SalespersonShow, ZOneFilter, LoginOperator, RptMenuPath, RptLegend, LetterFormat)
                End If
            End If
        End If
    End Function
End Class
