' Fills a form's MSHFlexGrid with the manual receipt numbers issued to the given parties in a date
' range, grouped under each issuing party (SMan), then writes a user log entry. The issues are
' read first. The temp table is then emptied and refilled by calling
' AS_GenrateTheListofNO_I_240511 once per issue, and a second query joins temp back to money,
' moneydetail and party to produce the rows. The grid loop relies on that query's ORDER BY: it
' writes a yellow header whenever SMan changes, a subtotal when the next row belongs to someone
' else, and a grand total at the end.
Partial Public Class EvneVex
    ''' <summary>
    ''' Sno goes into IN (...) unchanged, so it must already be a comma-separated party code list.
    ''' p_Dt1 and p_Dt2 must parse with CDate for the query and also hold day, month and year at
    ''' fixed character positions for the caption.
    ''' </summary>
    Public Sub AS_MReceiptReport_ALL_240511(ByVal Sno As Object, ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String)
        On Error Resume Next

        Dim p_Sdt, p_Edt, S_Show, co, S_Mode As Object
        Dim mlog As New clsPmsErrorLog
        Dim saco As New ADODB.Connection
        saco.Open(constring)
        '-------------------only temp file of MReceiptReport_COD-------------------
        Dim SastrKey As String = ""
        Dim saSql As String = ""
        Dim saSql2 As String = ""
        ' Rebuilds the caption date by position from characters 4-5, then 1-2, then 9-10, so input
        ' shaped DD/MM/YYYY is shown as MM/DD/YY.
        p_Sdt = Mid(p_Dt1, 4, 2) & "/" & Mid(p_Dt1, 1, 2) & "/" & Mid(p_Dt1, 9, 2)
        p_Edt = Mid(p_Dt2, 4, 2) & "/" & Mid(p_Dt2, 1, 2) & "/" & Mid(p_Dt2, 9, 2)

        If S_Show = 0 Then
            myform.Show()

        Else
            myform.Hide()
        End If

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
        myform.Label3.Text = "Manual Receipt Issue Report (ALL)" & " From " & p_Sdt & " To " & p_Edt
        myform.Text = "Manual Receipt Issue Report (ALL)"

        With myform
            '--------------------till here for temp file for reprinting whoel coud-------------

            Dim SaSql1 As String = ""

            Dim SaRs1 As New ADODB.Recordset
            Dim SaRs As New ADODB.Recordset
            ' party is the preserved side of the outer join, but the WHERE tests MReceiptissue
            ' columns and so drops unmatched parties, leaving only parties with an issue in range.
            SaSql1 = "SELECT MReceiptissue.Issueno, MReceiptissue.Issuedate, MReceiptissue.Pcode, MReceiptissue.SeriesName, MReceiptissue.Fromno, MReceiptissue.Tono,party.pname From party left outer join MReceiptissue  on MReceiptissue.pcode=party.pcode WHERE (MReceiptissue.Pcode IN (" & Sno & ")) AND MReceiptissue.issuedate BETWEEN #" & Format(CDate(p_Dt1), "MM/dd/yyyy") & "# AND #" & Format(CDate(p_Dt2), "MM/dd/yyyy") & "# order by party.pname"
            If SaRs1.State = ADODB.ObjectStateEnum.adStateOpen Then SaRs1.Close()
            SaRs1.Open(SaSql1, saco, ADODB.CursorTypeEnum.adOpenStatic)
            'sa sman record
            Dim Sman As Double = 0
            Dim GSman As Double = 0
            Dim Scnt As Long = 0
            Dim GScnt As Long = 0

            ' With no issues the method returns before touching temp, the grid or the user log.
            If SaRs1.RecordCount = 0 Then
                SaRs1.Close()
                saco.Close()
                Exit Sub
            End If

            'delete temp
            saco.Execute("Delete * from [temp]")
            'bank temp entry
            While Not SaRs1.EOF

                ' temp was emptied just before this loop, so the report query, which drives off
                ' temp by matching temp.dstring to money.MRecno and temp.dlong to party.pcode,
                ' sees only this run's rows. A Null SeriesName is passed as an empty string.
                AS_GenrateTheListofNO_I_240511(SaRs1.Fields("fromno").Value, SaRs1.Fields("tono").Value, IIf(IsDBNull(SaRs1.Fields("SeriesName").Value), "", SaRs1.Fields("SeriesName").Value), SaRs1.Fields("pcode").Value, saco)
                SaRs1.MoveNext()

            End While
            SaRs1.MoveFirst()
            Dim iSaRs As New ADODB.Recordset

            'entry
            saSql = "SELECT money.mno, money.mdate, moneydetail.cramount, party_1.pname, money.narration,  party.pname AS SMan, temp.dstring, moneydetail.acctype, [money].mop,[money].mopdate,[money].mopno,[money].mopbank,[money].moppay,[money].cleardate FROM ((temp LEFT JOIN ([money] LEFT JOIN moneydetail ON money.mno = moneydetail.mno) ON temp.dstring = money.MRecno) LEFT JOIN party AS party_1 ON moneydetail.pcode = party_1.pcode) LEFT JOIN party ON temp.dlong = party.pcode ORDER BY party.pname, temp.dstring, money.mno"

            ' Every LEFT JOIN hangs off temp, so a number in temp with no money row still produces
            ' a grid row with blank receipt fields and amount 0. Ordering by SMan name keeps each
            ' party's rows together for the break logic below.
            If SaRs.State = ADODB.ObjectStateEnum.adStateOpen Then SaRs.Close()
            SaRs.Open(saSql, saco, ADODB.CursorTypeEnum.adOpenStatic)

            saSql2 = "Manual Receipt Issue Report (According To ALL Date)" & " From " & p_Sdt & " To  " & p_Edt

            If S_Show = 0 Then

            End If

            If SaRs.RecordCount > 0 Then
                With .MSHFlexGrid1
                    .FixedCols = 0
                    .FixedRows = 1

                    While Not SaRs.EOF
                        '8 columns are used for the each type of impresssion's
                        Dim saacType As String = "Cr"
                        ' A missing acctype counts as credit, and only rows marked Dr are skipped.
                        ' A skipped row still advances the cursor and can close a group below.
                        If IsDBNull(SaRs.Fields("acctype").Value) Then
                            saacType = "Cr"
                        Else
                            saacType = SaRs.Fields("acctype").Value
                        End If

                        If saacType <> "Dr" Then 'Not DEBIT
                            ' A header row is added when a credit row's SMan differs from the
                            ' current key, with Null names shown as BLANK. GScnt counts these
                            ' headers, and Scnt restarts for the new group.
                            If SastrKey = "" Or SastrKey <> IIf(IsDBNull(SaRs.Fields("sman").Value), "BLANK", SaRs.Fields("sman").Value) Then

                                'sa key colour change
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, IIf(IsDBNull(SaRs.Fields("sman").Value), "BLANK", SaRs.Fields("sman").Value))
                                .Row = .Rows - 1
                                .Col = 0
                                .CellBackColor = Drawing.Color.Yellow
                                .CellFontBold = True
                                SastrKey = IIf(IsDBNull(SaRs.Fields("sman").Value), "BLANK", SaRs.Fields("sman").Value)

                                Scnt = 0
                                GScnt = GScnt + 1

                            End If

                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, CStr(SaRs.Fields("dstring").Value))
                            .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(SaRs.Fields("mno").Value), "", SaRs.Fields("mno").Value))

                            .set_TextMatrix(.Rows - 1, 2, IIf(IsDBNull(SaRs.Fields("mdate").Value), "", Format(SaRs.Fields("mdate").Value, "dd/MM/yy")))

                            ' Null amounts count as 0, both in the cell and in the running totals
                            ' Sman (per group) and GSman (whole report).
                            Dim SaAmt As Double = IIf(IsDBNull(SaRs.Fields("cramount").Value), 0, SaRs.Fields("cramount").Value)
                            .set_TextMatrix(.Rows - 1, 3, Format(SaAmt, "#0.00"))

                            Sman = Sman + SaAmt
                            GSman = GSman + SaAmt

                            .set_TextMatrix(.Rows - 1, 4, IIf(IsDBNull(SaRs.Fields("pname").Value), "", SaRs.Fields("pname").Value))

                            .set_TextMatrix(.Rows - 1, 5, IIf(IsDBNull(SaRs.Fields("narration").Value), "", SaRs.Fields("narration").Value))

                            Dim mip As String = ""
                            If SaRs.Fields("mop").Value & "" = "C" Then
                                mip = "CASH"
                            ElseIf SaRs.Fields("mop").Value & "" = "H" Then
                                mip = "CHEQUE"
                            End If
                            .set_TextMatrix(.Rows - 1, 6, mip)

                            Dim mipno, mipdate, mipbank, moppay, mipcleardate As String
                            mipno = "No: "
                            mipdate = "Date: "
                            mipbank = "Bank: "
                            moppay = "MOP Pay: "
                            mipcleardate = "Clear Date: "

                            ' Column 7 is filled only for cheques (mop H), and each part keeps its
                            ' bare label when its value is missing. A present clear date replaces
                            ' its label entirely, and a present pay value is labelled Pay: instead
                            ' of MOP Pay:.
                            If Not IsDBNull(SaRs.Fields("mopno").Value) And SaRs.Fields("mopno").Value <> "" Then
                                mipno = "No: " & SaRs.Fields("mopno").Value
                            End If

                            If Not IsDBNull(SaRs.Fields("mopdate").Value) Then
                                mipdate = "Date: " & Format(SaRs.Fields("mopdate").Value, "dd/MM/yy")
                            End If

                            If Not IsDBNull(SaRs.Fields("mopbank").Value) And SaRs.Fields("mopbank").Value <> "" Then
                                mipbank = "Bank: " & SaRs.Fields("mopbank").Value
                            End If

                            If Not IsDBNull(SaRs.Fields("moppay").Value) And SaRs.Fields("moppay").Value <> "" Then
                                moppay = "Pay: " & SaRs.Fields("moppay").Value
                            End If

                            If Not IsDBNull(SaRs.Fields("cleardate").Value) Then
                                mipcleardate = Format(SaRs.Fields("cleardate").Value, "dd/MM/yy")
                            End If

                            If SaRs.Fields("mop").Value & "" = "H" Then
                                .set_TextMatrix(.Rows - 1, 7, mipno & ", " & mipdate & ", " & mipbank & ", " & moppay & ", " & mipcleardate)
                            Else
                                .set_TextMatrix(.Rows - 1, 7, "")
                            End If


                            Scnt = Scnt + 1
                        End If ' End Of If For Filtering Data

                        SaRs.MoveNext()

                        ' The next row's SMan, read after MoveNext, decides whether the current
                        ' group ends. At EOF the comparison value is empty, which differs from any
                        ' header key, so the last group is closed as well.
                        Dim next_salesman As String = ""
                        If SaRs.EOF = True Then
                            next_salesman = ""
                        Else
                            next_salesman = IIf(IsDBNull(SaRs.Fields("sman").Value), "BLANK", SaRs.Fields("sman").Value)
                        End If

                        If SastrKey <> next_salesman Then
                            ' A subtotal row is written only when the group had at least two
                            ' credit rows. For example, 100.00, 50.00 and 25.00 give SMan TOTAL: 3
                            ' with 175.00, while a one-row group gets no subtotal. The counters
                            ' reset either way.
                            If Scnt > 1 Then

                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 0, "SMan TOTAL: " & Scnt)
                                .set_TextMatrix(.Rows - 1, 3, Format(Sman, "#0.00"))
                                .Row = .Rows - 1
                                .Col = 0
                                .CellFontBold = True
                                .CellFontItalic = True
                                .Col = 3
                                .CellFontBold = True
                                .CellFontItalic = True
                            End If
                            Scnt = 0
                            Sman = 0
                        End If

                    End While
                    If Val(S_Mode) > 0 Then
                        SaRs1.Close()
                    End If
                    ' A grand total needs more than one group. Three rows are added and the total
                    ' goes in the middle one, leaving a blank row on each side: a 10-row grid
                    ' becomes 13 rows with the total at index 11.
                    If GScnt > 1 Then

                        .Rows = .Rows + 3
                        .set_TextMatrix(.Rows - 2, 0, "GRAND TOTAL: " & GScnt)
                        .set_TextMatrix(.Rows - 2, 3, Format(GSman, "#0.00"))
                        .Row = .Rows - 2
                        .Col = 0
                        .CellFontBold = True
                        .CellBackColor = Drawing.Color.Yellow

                        .Col = 3
                        .CellFontBold = True
                        .CellBackColor = Drawing.Color.Yellow
                    End If
                    .FixedCols = 0
                    .FixedRows = 1
                    .Col = 0 'Cell
                    .Row = 2 'Row
                End With
            End If
        End With

        'wriring in user log

        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        '---------for cleanup practice-----------
        If saco.State = ADODB.ObjectStateEnum.adStateOpen Then saco.Close()
    End Sub
End Class
