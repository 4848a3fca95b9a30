' Fills the passed form's grid with Meeting rows joined to their party and account group, limited
' to a date range, to lists of group and party codes and, by TagType, to the meeting's continue
' flag. Rows arrive sorted by group, party and date, so one pass can write a highlighted header
' before each group, a count line after it and a grand count at the end. A progress window opens
' on the first record and is polled on each later one, so the user can cancel mid-run. When the
' grid is done, the caption is set, the run is logged and the form is shown.
Partial Public Class EvneVex
    Public Sub As_ImportantDateAndMeetingReport_240511(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal TagType As Object, ByVal ACNo As Object, ByVal PartyCode As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim Con1 As New ADODB.Connection
        Con1.Open(constring)
        ' If the connection cannot be opened, the error text is shown and the grid is left as it
        ' was.
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Exit Sub
        End If
        Dim i As Long, Str As String, grp, prevgrp As String, cno As Integer
        Dim rds As New ADODB.Recordset
        Dim rstr, rGstr As String
        Dim p As Double, grcnt1 As Long, grcnt2 As Long
        Dim t As String, cdt As Integer
        Dim ct1 As String
        Dim pr As Integer
        With myform
            With .MSHFlexGrid1
                ' Row 0 holds the headings and row 1 stays blank, so data rows are appended from
                ' row 2 on.
                .Rows = 2
                .set_Cols(7)
                'DATE
                .set_TextMatrix(0, 0, "DATE")
                .set_ColAlignment(0, 1)
                .set_ColWidth(0, 1100)
                .set_ColAlignmentfixed(0, 1)
                'accountname
                .set_TextMatrix(0, 1, "ACCOUNT NAME")
                .set_ColAlignment(1, 1)
                .set_ColWidth(1, 2200)
                .set_ColAlignmentfixed(1, 1)
                'ADDRESS
                .set_TextMatrix(0, 2, "ADDRESS")
                .set_ColAlignment(2, 1)
                .set_ColWidth(2, 2000)
                .set_ColAlignmentfixed(2, 1)
                'CITY
                .set_TextMatrix(0, 3, "CITY")
                .set_ColAlignment(3, 1)
                .set_ColWidth(3, 1300)
                .set_ColAlignmentfixed(3, 1)
                'PHONE
                .set_TextMatrix(0, 4, "PHONE")
                .set_ColAlignment(4, 1)
                .set_ColWidth(4, 1500)
                .set_ColAlignmentfixed(4, 1)
                'MESSAGE
                .set_TextMatrix(0, 5, "MESSAGE")
                .set_ColAlignment(5, 1)
                .set_ColWidth(5, 3000)
                .set_ColAlignmentfixed(5, 1)
                'STATUS
                .set_TextMatrix(0, 6, "STATUS")
                .set_ColAlignment(6, 1)
                .set_ColWidth(6, 1600)
                .set_ColAlignmentfixed(6, 1)
                rstr = ""
                ct1 = " "
                ' TagType 1 keeps only continuing meetings and 2 only discontinued ones; any other
                ' value, such as 0, adds no filter.
                If TagType = 1 Then
                    ct1 = " and [meeting].[continue]=true "
                ElseIf TagType = 2 Then
                    ct1 = " and [meeting].[continue]=false "
                End If
                ' ACNo and PartyCode are pasted into IN clauses as comma lists, so each must hold
                ' at least one code. Dates go in as #month/day/year# literals.
                rstr = "SELECT [groupaccount].[groupname], [Meeting].[mdate], [party].[pname], [party].[address1], " & _
                " [party].[address2], [party].[city], [party].[phone1], [party].[phone2], [party].[phone3], [Meeting].[narration], [Meeting].[Continue] FROM ([Meeting] " & _
                " LEFT JOIN [party] ON [Meeting].[pcode] = [party].[pcode]) LEFT JOIN [groupaccount] " & _
                " ON [party].[accounttype] = [groupaccount].[groupaccno] where [meeting].[mdate] between #" & Format(cdt1, "MM/dd/yyyy") & "# and #" & Format(cdt2, "MM/dd/yyyy") & "# and [groupaccount].[groupaccno] in (" & ACNo & ") " & _
                " and [party].[pcode] in (" & PartyCode & ") " & ct1 & " order by [groupaccount].[groupname], [party].[pname],[meeting].[mdate]"

                rds = Nothing
                rds = New ADODB.Recordset
                ' Under On Error Resume Next, clearing Err first means the check below only reacts
                ' to an error raised by this Open.
                Err.Clear()
                rds.Open(rstr, Con1, ADODB.CursorTypeEnum.adOpenStatic)
                If Err.Number <> 0 Then
                    MsgBox(Err.Description)
                    Con1.Close()
                    Exit Sub
                End If
                grcnt1 = 0
                grcnt2 = 0
                p = 0

                '------------------------------------------------

                t = rds.RecordCount + 1
                i = 1

                ' A static cursor gives a real RecordCount, so an empty result skips the loop and
                ' leaves only the headings.
                If rds.RecordCount > 0 Then
                    Do While Not rds.EOF
                        ' AbsolutePosition is 1 for the first record, which opens the progress
                        ' window. Each later record asks that window whether the user cancelled,
                        ' and a true answer closes everything and leaves without showing the form.
                        cno = rds.AbsolutePosition


                        i = cno
                        Str = "Important Date && Meeting Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        If Val(i) = 1 Then
                            pr = pmsSetProcess("Please Wait !!! Preparing Report.....", Str)
                        Else
                            If pmsProcessStatus(pr, "") Then
                                rds.Close()
                                Con1.Close()
                                Exit Sub
                            End If
                        End If
                        rGstr = "Gathering Information....."


                        ' A null group name is shown and compared as "BLANK", so ungrouped parties
                        ' gather under one header. grcnt2 counts these headers, one per group.
                        If grp = "" Or grp <> IIf(IsDBNull(rds.Fields("groupname").Value), "BLANK", rds.Fields("groupname").Value) Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(rds.Fields("groupname").Value), "BLANK", rds.Fields("groupname").Value))
                            .Row = .Rows - 1
                            .Col = 1
                            .CellBackColor = Color.Yellow
                            .CellFontBold = True
                            grp = IIf(IsDBNull(rds.Fields("groupname").Value), "BLANK", rds.Fields("groupname").Value)
                            grcnt1 = 0
                            grcnt2 = grcnt2 + 1
                        End If
                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, Format(rds.Fields("mdate").Value, "dd/MM/yy"))
                        .set_TextMatrix(.Rows - 1, 1, IIf(IsDBNull(rds.Fields("pname").Value), "", rds.Fields("pname").Value))
                        .set_TextMatrix(.Rows - 1, 2, IIf(IsDBNull(rds.Fields("address1").Value), "", rds.Fields("address1").Value))
                        .set_TextMatrix(.Rows - 1, 3, IIf(IsDBNull(rds.Fields("city").Value), "", rds.Fields("city").Value))
                        ' The phone cell joins the non-empty numbers with commas.
                        .set_TextMatrix(.Rows - 1, 4, IIf(IsDBNull(rds.Fields("phone1").Value.ToString) Or rds.Fields("phone1").Value.ToString = "", "", rds.Fields("phone1").Value.ToString & ",") & _
                                                      IIf(IsDBNull(rds.Fields("phone2").Value.ToString) Or rds.Fields("phone2").Value.ToString = "", "", rds.Fields("phone2").Value.ToString & ",") & _
                                                      IIf(IsDBNull(rds.Fields("phone3").Value.ToString) Or rds.Fields("phone3").Value.ToString = "", "", rds.Fields("phone3").Value.ToString))
                        .set_TextMatrix(.Rows - 1, 5, IIf(IsDBNull(rds.Fields("narration").Value), "", rds.Fields("narration").Value))
                        If rds.Fields("continue").Value = True Then
                            .set_TextMatrix(.Rows - 1, 6, "Continue")
                        Else
                            .set_TextMatrix(.Rows - 1, 6, "Dis-Continue")
                        End If
                        grcnt1 = grcnt1 + 1
                        rds.MoveNext()
                        ' After MoveNext the next record's group is read ahead. At end of data
                        ' prevgrp is "", which differs from grp and closes the last group.
                        prevgrp = ""
                        If rds.EOF Then
                            prevgrp = ""
                        Else
                            prevgrp = IIf(IsDBNull(rds.Fields("groupname").Value), "BLANK", rds.Fields("groupname").Value)

                        End If
                        If grp <> prevgrp Then
                            ' Only groups with two or more meetings get a count line. For example,
                            ' group A with 3 meetings followed by B with 1 gives "GROUP TOTAL : 3"
                            ' after A and no line after B.
                            If grcnt1 > 1 Then
                                .Rows = .Rows + 1
                                .set_TextMatrix(.Rows - 1, 1, "GROUP TOTAL : " & grcnt1)
                                .Row = .Rows - 1
                                .Col = 1
                                .CellFontBold = True
                                .CellFontItalic = True
                            End If
                            grcnt1 = 0
                        End If
                    Loop
                End If
                ' State 1 means open, so the recordset is closed and released before the grand
                ' count is written.
                If Not IsNothing(rds) Then
                    If rds.State = 1 Then
                        rds.Close()
                    End If
                    rds = Nothing
                End If
                If Val(cdt) > 0 Then
                    rds.Close()
                End If

                '-----------------------------------------------------
                If grcnt2 > 1 Then
                    .Rows = .Rows + 3
                    .set_TextMatrix(.Rows - 2, 1, "G TOTAL : " & grcnt2)
                    .Row = .Rows - 2
                    .Col = 1
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow
                End If

                ' One fixed row keeps the headings in view while scrolling. The current cell goes
                ' to the second-to-last row, which is the grand count row when one was written.
                .FixedCols = 0
                .FixedRows = 1
                .Col = 1
                .Row = .Rows - 2
            End With
            Dim ReportType As String
            ' ReportType only labels the caption, using the same TagType values as the filter
            ' above.
            If TagType = 0 Then
                ReportType = "ALL"
            ElseIf TagType = 1 Then
                ReportType = "Continue"
            ElseIf TagType = 2 Then
                ReportType = "Dis-Continue"
            End If

            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)

            .Label3.Text = "Important Date && Meeting Report " & " [" & ReportType & "] " & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Text = "Important Date & Meeting Report"
            ' The log gets the form title and at most the first 200 characters of the label text.
            Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
            ' The progress window is closed here, once the grid is complete, and the form is shown
            ' after it.
            Call pmsCloseProcess(pr)
            .Show()
        End With
        Con1.Close()
        rds = Nothing


        GC.Collect()

    End Sub


End Class
