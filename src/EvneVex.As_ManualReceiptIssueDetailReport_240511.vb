' Fills a form's grid with manual receipt detail, or hands off to a date-range report. When a
' receipt number is given, it queries that receipt's money, detail and party records and writes
' one grid row per detail line. Otherwise a one-letter type code picks one of four date-range
' report methods, which receive the same form, connection string and dates. Both paths then write
' a user log entry and close the connection this method opened. Errors are suppressed throughout,
' so a failing step is skipped rather than stopping the report.
Partial Public Class EvneVex

    Public Sub As_ManualReceiptIssueDetailReport_240511(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal p_tprod As Object, ByVal SDateType As Object, ByVal Sno As Object, ByVal MANUAL_R As Object)
        ' Any statement that raises an error, including a failed connection open or a grid write,
        ' is skipped and the next statement runs.
        On Error Resume Next
        Dim SqlStr As String
        Dim ErrLog As New clsPmsErrorLog
        Dim ObjCon1 As New ADODB.Connection
        ObjCon1.Open(constring)
        Dim ObjRs1 As New ADODB.Recordset
        Dim MOP As String
        Dim MOPDET As String
        Dim I As Integer
        SqlStr = ""
        MOP = ""
        MOPDET = ""
        I = 0
        With myform
            With .MSHFlexGrid1
                ' Resets the grid to a header row plus one blank row in an eight-column layout,
                ' which stays as it is when the date-type code matches none of the four reports.
                .Rows = 2
                .set_Cols(8)
                .FixedCols = 1
                .set_TextMatrix(0, 0, "MANUAL R NO")
                .set_ColAlignment(0, 1)
                .set_ColWidth(0, 2000)
                .set_TextMatrix(0, 1, "MNO")
                .set_ColAlignment(1, 1)
                .set_ColWidth(1, 1000)
                .set_TextMatrix(0, 2, "DATE")
                .set_ColAlignment(2, 1)
                .set_ColWidth(2, 1200)
                .set_TextMatrix(0, 3, "AMT")
                .set_ColAlignment(3, 7)
                .set_ColWidth(3, 1500)
                .set_ColAlignmentFixed(3, 7)
                .set_TextMatrix(0, 4, "PARTY NAME")
                .set_ColAlignment(4, 1)
                .set_ColWidth(4, 2500)
                .set_TextMatrix(0, 5, "REMAKRS")
                .set_ColAlignment(5, 1)
                .set_ColWidth(5, 3000)
                .set_TextMatrix(0, 6, "MOP")
                .set_ColAlignment(6, 1)
                .set_ColWidth(6, 1000)
                .set_TextMatrix(0, 7, "MOP DETAIL")
                .set_ColAlignment(7, 1)
                .set_ColWidth(7, 3000)
            End With

            ' A non-empty receipt number selects the single-receipt query; an empty one falls
            ' through to the date-type dispatch.
            If MANUAL_R <> "" Then

                ' Left joins keep money rows that lack detail or party matches, and the party
                ' table is joined twice: once as the salesman through SALESPERSONNO and once as
                ' each detail line's party through MONEYDETAIL.PCODE, giving one row per detail
                ' line.
                SqlStr = "SELECT [MONEY].MRECNO, [MONEY].MNO, [MONEY].MDATE, MONEYDETAIL.DRAMOUNT, MONEYDETAIL.CRAMOUNT, [MONEY].MOP, " & _
                "PARTY.PNAME AS PARTY, SALENO.PNAME AS SALESMAN, " & _
                "[MONEY].NARRATION, [MONEY].MOPBANK, [MONEY].MOPPAY, [MONEY].MOPNO, [MONEY].MOPDATE, [MONEY].CLEARDATE " & _
                "FROM (([MONEY] LEFT JOIN MONEYDETAIL ON [MONEY].MNO=MONEYDETAIL.MNO) LEFT JOIN PARTY AS SALENO ON SALENO.PCODE=MONEY.SALESPERSONNO) LEFT JOIN PARTY ON PARTY.PCODE=MONEYDETAIL.PCODE " & _
                "WHERE [MONEY].MRECNO=?"

                Dim Cmd As New ADODB.Command
                Cmd.ActiveConnection = ObjCon1
                Cmd.CommandText = SqlStr
                ' The receipt number is bound as a parameter, not spliced into the SQL; its
                ' declared size is the value's length, floored at 1.
                Cmd.Parameters.Append(Cmd.CreateParameter("MRECNO", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(CStr(MANUAL_R))), CStr(MANUAL_R)))
                ' A static cursor is used because it reports a real RecordCount, which the next
                ' check needs; a forward-only cursor reports -1.
                ObjRs1.Open(Cmd, , ADODB.CursorTypeEnum.adOpenStatic)

                If ObjRs1.RecordCount > 0 Then
                    With .MSHFlexGrid1
                        ' Widens the grid to nine columns and relabels headers 3 to 8 to split
                        ' debit and credit amounts; headers 0 to 2 keep their earlier text.
                        .set_Cols(9)
                        ObjRs1.MoveFirst()

                        .set_TextMatrix(0, 3, "PARTY NAME")
                        .set_ColAlignment(3, 1)
                        .set_ColWidth(3, 3000)

                        .set_TextMatrix(0, 4, "DR AMT")
                        .set_ColAlignment(4, 7)
                        .set_ColWidth(4, 1500)

                        .set_TextMatrix(0, 5, "CR AMT")
                        .set_ColAlignment(5, 7)
                        .set_ColWidth(5, 1500)

                        .set_TextMatrix(0, 6, "REMARKS")
                        .set_ColAlignment(6, 1)
                        .set_ColWidth(6, 3000)

                        .set_TextMatrix(0, 7, "MOP")
                        .set_ColAlignment(7, 1)
                        .set_ColWidth(7, 1200)

                        .set_TextMatrix(0, 8, "MOP DETAIL")
                        .set_ColAlignment(8, 1)
                        .set_ColWidth(8, 1200)

                        ' Row 1 holds only the salesman name from the first record, and detail
                        ' lines start at row 2. Rows grows one ahead of each write, so three
                        ' records give header, salesman row, rows 2 to 4, a blank row 5, and Rows
                        ' = 6.
                        I = 1
                        .set_TextMatrix(I, 3, ObjRs1.Fields("SALESMAN").Value)
                        .Rows = .Rows + 1
                        I = I + 1
                        Do While ObjRs1.EOF = False

                            .set_TextMatrix(I, 0, ObjRs1.Fields("MRECNO").Value)
                            .set_TextMatrix(I, 1, ObjRs1.Fields("MNO").Value)
                            .set_TextMatrix(I, 2, Format(ObjRs1.Fields("MDATE").Value, "dd/MM/yy"))
                            .set_TextMatrix(I, 3, ObjRs1.Fields("PARTY").Value)
                            .set_TextMatrix(I, 4, Format(ObjRs1.Fields("DRAMOUNT").Value, "######0.00"))
                            .set_TextMatrix(I, 5, Format(ObjRs1.Fields("cRAMOUNT").Value, "######0.00"))
                            .set_TextMatrix(I, 6, ObjRs1.Fields("NARRATION").Value)

                            ' MOP is not cleared per record, so a code other than C or H shows the
                            ' previous record's text, or an empty cell before any match.
                            If ObjRs1.Fields("mop").Value = "C" Then
                                MOP = "CASH"
                            Else
                                If ObjRs1.Fields("mop").Value = "H" Then
                                    MOP = "CHEQUE"
                                End If
                            End If

                            .set_TextMatrix(I, 7, MOP)

                            ' Joins the non-null payment fields in the order number, date, bank,
                            ' clear date, each followed by a comma; with only number 456 and bank
                            ' X set, the cell reads "456,X,".
                            MOPDET = ""
                            If Not IsDBNull(ObjRs1.Fields("mopno").Value) Then MOPDET = ObjRs1.Fields("mopno").Value & ","
                            If Not IsDBNull(ObjRs1.Fields("mopdate").Value) Then MOPDET = MOPDET & ObjRs1.Fields("mopdate").Value & ","
                            If Not IsDBNull(ObjRs1.Fields("mopbank").Value) Then MOPDET = MOPDET & ObjRs1.Fields("mopbank").Value & ","
                            If Not IsDBNull(ObjRs1.Fields("cleardate").Value) Then MOPDET = MOPDET & ObjRs1.Fields("cleardate").Value & ","

                            .set_TextMatrix(I, 8, MOPDET)
                            .Rows = .Rows + 1
                            I = I + 1
                            ObjRs1.MoveNext()
                        Loop
                    End With
                End If

            Else
                ' Only the codes I, N, R and A run a report; any other code leaves just the header
                ' grid.
                If SDateType = "I" Then
                    AS_MReceiptReport_IssueDateWise_240511(Sno, myform, constring, p_Dt1, p_Dt2)
                ElseIf SDateType = "N" Then
                    AS_MReceiptReport_Non_240511(Sno, myform, constring, p_Dt1, p_Dt2)
                ElseIf SDateType = "R" Then
                    AS_MReceiptReport_ReceiveDateWise_240511(Sno, myform, constring, p_Dt1, p_Dt2)
                ElseIf SDateType = "A" Then
                    AS_MReceiptReport_ALL_240511(Sno, myform, constring, p_Dt1, p_Dt2)
                End If
            End If
            ' Logs the form caption and the first 200 characters of Label3's text after either
            ' path.
            WriteUserlog(myform.Text, Mid((myform.Label3.Text), 1, 200), constring, LoginOperator)

            ' State 1 means open, so the connection is closed only when it actually opened.
            If ObjCon1.State = 1 Then
                ObjCon1.Close()
            End If
        End With
    End Sub

End Class
