' Builds a grid report of manually issued receipt numbers that have no matching money entry. Issue
' rows for the given party codes and date range are read first, and each issue's number range is
' expanded into single numbers in the temp table by AS_GenrateTheListofNO_I_240511. Temp is then
' left-joined to money and moneydetail, keeping the numbers where acctype is null. Those rows fill
' the form's MSHFlexGrid1, grouped by party name with a yellow header per group, subtotals and a
' grand count of groups. Temp is emptied before refilling, so rows from earlier runs do not carry
' over.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class EvneVex
        Public Sub AS_MReceiptReport_Non_240511(ByVal Sno As Object, ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String)
            ' Any runtime error jumps to the end label, which shows the error message and closes
            ' the connections.
            On Error GoTo abc_Renamed
            Dim con2, con1 As New ADODB.Connection
            Dim errlog As New clsPmsErrorLog
            Dim rs_all, rs1 As New ADODB.Recordset
            Dim qr, qr1, strprevsman, strprevsman1 As String
            Dim newdt As Date
            Dim tp, tt As Object
            Dim message, macro_name As String
            Dim Rcount, a1 As Integer
            con1.Open(constring)
            strprevsman = ""

            ' Reorders the first two date fields and keeps a two-digit year for the caption; for
            ' example "15/03/2024" gives "03/15/24".
            tp = Mid(p_Dt1, 4, 2) & "/" & Mid(p_Dt1, 1, 2) & "/" & Mid(p_Dt1, 9, 2)
            tt = Mid(p_Dt2, 4, 2) & "/" & Mid(p_Dt2, 1, 2) & "/" & Mid(p_Dt2, 9, 2)
            ' a1 keeps its default of zero here, so Show is the branch taken.
            If a1 = 0 Then
                myform.Show()
            Else
                myform.Hide()
            End If

            myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
            myform.Label3.Text = "Manual Receipt Issue Report (Not Received) From " & tp & " To " & tt
            myform.Text = "Manual Receipt Issue Report (Not Received)"


            With myform
                ' The dates are reformatted as MM/dd/yyyy inside # delimiters, and CDate reads
                ' p_Dt1 and p_Dt2 by the current culture. The WHERE clause tests MReceiptissue
                ' columns, so parties with no issue rows are dropped despite the outer join.
                qr = "SELECT MReceiptissue.Issueno, MReceiptissue.Issuedate, MReceiptissue.Pcode, MReceiptissue.SeriesName, MReceiptissue.Fromno, MReceiptissue.Tono,party.pname " _
                & "From party left outer join MReceiptissue  on MReceiptissue.pcode=party.pcode WHERE (MReceiptissue.Pcode IN (" & AS_PcodeList_240511(Sno) & ")) AND MReceiptissue.issuedate BETWEEN #" & Format(CDate(p_Dt1), "MM/dd/yyyy") & "# AND #" & Format(CDate(p_Dt2), "MM/dd/yyyy") & "# order by party.pname"

                If rs_all.State = 1 Then rs_all.Close()

                rs_all.Open(qr, con1, CursorTypeEnum.adOpenStatic)
                Dim ltotvalue As Double = 0
                Dim lusedvalue As Double = 0
                Dim lrecord As Long = 0 'from NO to no
                Dim lgrtotal As Long = 0
                ' With no issues the sub returns before con2 opens, leaving the titled form with
                ' an untouched grid.
                If rs_all.RecordCount = 0 Then
                    rs_all.Close()
                    con1.Close()
                    Return
                End If

                con2.Open(constring)
                ' Temp is cleared so only this run's expanded numbers are joined below.
                con2.Execute("Delete * from [temp]")
                While Not rs_all.EOF

                    ' A null SeriesName becomes an empty prefix, and the party code is stored with
                    ' each number so the next query can look up the name.
                    Call AS_GenrateTheListofNO_I_240511(rs_all.Fields("fromno").Value, rs_all.Fields("tono").Value, IIf(IsDBNull(rs_all.Fields("SeriesName").Value), "", rs_all.Fields("SeriesName").Value), rs_all.Fields("pcode").Value, con2)

                    rs_all.MoveNext()

                End While
                rs_all.MoveFirst()
            Dim rs_all1 As New ADODB.Recordset
            Dim qr_1 As String = ""

            ' Each temp number is matched to money by MRecno and to moneydetail by mno; a null
            ' acctype keeps numbers with no moneydetail row. The name comes from the party stored
            ' in temp.dlong.
            qr_1 = "select dstring,acctype,sman from(SELECT temp.dstring, moneydetail.acctype, party.pname AS SMan FROM (((temp LEFT OUTER JOIN party ON temp.dlong = party.pcode) LEFT OUTER JOIN ([money] LEFT OUTER JOIN moneydetail ON [money].mno = moneydetail.mno) ON temp.dstring = [money].MRecno) LEFT OUTER JOIN party party_1 ON moneydetail.pcode = party_1.pcode)) where acctype is Null"
            If rs_all1.State = 1 Then rs_all1.Close()
            rs_all1.Open(qr_1, con2, CursorTypeEnum.adOpenStatic)

            strprevsman1 = "Manual Receipt Issue Report (Not Received) From " & tp & " To  " & tt
            If a1 = 0 Then


            End If
            If rs_all1.RecordCount <= 0 Then

            Else
                Dim vRcnt As Long
                vRcnt = rs_all.RecordCount

                With myform
                    .MSHFlexGrid1.FixedCols = 0
                    .MSHFlexGrid1.FixedRows = 1

                    While Not rs_all1.EOF


                        ' Compares only with the previous row's name, so rows with the same name
                        ' must be adjacent to share one header. A null name is shown as "BLANK".
                        If (strprevsman = "" Or strprevsman <> IIf(IsDBNull(rs_all1.Fields("sman").Value), "BLANK", rs_all1.Fields("sman").Value)) Then
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 0) = IIf(IsDBNull(rs_all1.Fields("sman").Value), "BLANK", rs_all1.Fields("sman").Value)
                            .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellBackColor = Color.Yellow
                            .MSHFlexGrid1.CellFontBold = True
                            strprevsman = IIf(IsDBNull(rs_all1.Fields("sman").Value), "BLANK", rs_all1.Fields("sman").Value)
                            lrecord = 0
                            lgrtotal += 1
                        End If
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 0) = rs_all1.Fields("dstring").Value


                        lrecord = lrecord + 1
                        ' Reads the next row's name before the loop repeats; at the end an empty
                        ' name forces the last group to close. For names A, A, B: A gets "SMan
                        ' TOTAL: 2", and B, with one number, gets no subtotal.
                        rs_all1.MoveNext()
                        Dim str_value As String = ""
                        If rs_all1.EOF Then
                            str_value = ""
                        Else
                            str_value = IIf(IsDBNull(rs_all1.Fields("sman").Value), "BLANK", rs_all1.Fields("sman").Value)
                        End If


                        If strprevsman <> str_value Then

                            ' A group with a single number gets no subtotal row.
                            If (lrecord > 1) Then
                                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                                .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 1, 0) = "SMan TOTAL: " & CStr(lrecord)
                                .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 1

                                .MSHFlexGrid1.Col = 0
                                .MSHFlexGrid1.CellFontBold = True

                                .MSHFlexGrid1.CellFontItalic = True
                            End If
                            lrecord = 0
                            ltotvalue = 0
                        End If

                    End While
                    ' lgrtotal counts group headers, not numbers. The three added rows put the
                    ' total in the middle one, with a blank row on each side.
                    If lgrtotal > 1 Then
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 3
                        .MSHFlexGrid1.TextMatrix(.MSHFlexGrid1.Rows - 2, 0) = "GRAND TOTAL: " & CStr(lgrtotal)
                        .MSHFlexGrid1.Row = .MSHFlexGrid1.Rows - 2

                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                    End If
                    .MSHFlexGrid1.FixedCols = 0
                    .MSHFlexGrid1.FixedRows = 1
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.Row = 2

                End With
EndPart:


            End If
        End With
        ' Closes both connections on the normal path; the State check covers con2 when it was
        ' never opened.
        If con2.State = 1 Then con2.Close()
        If con1.State = 1 Then con1.Close()
        Exit Sub
' Any error in the sub lands here, shows the message and closes whichever connections are open.
abc_Renamed:
        MsgBox(Err.Description)
        If con2.State = 1 Then con2.Close()
        If con1.State = 1 Then con1.Close()
    End Sub

''' <summary>
''' Splits Sno on commas, trims spaces and then single quotes, and converts each part with CLng; for
''' example "'12', 7" gives "12,7". A part that is not numeric raises an error, which the caller's
''' handler reports.
''' </summary>
Private Function AS_PcodeList_240511(ByVal Sno As Object) As String
    Dim parts() As String = Split(CStr(Sno), ",")
    Dim codes(parts.Length - 1) As String
    For k As Integer = 0 To parts.Length - 1
        codes(k) = CStr(CLng(Trim(parts(k)).Trim("'"c)))
    Next
    Return String.Join(",", codes)
End Function

''' <summary>
''' Inserts one temp row per number from FNo to TNo inclusive, each as the prefix followed by the
''' number; for example 101 to 103 with "AB" gives AB101, AB102 and AB103. When FNo is greater than
''' TNo nothing is inserted. SMan 0 leaves dlong unset.
''' </summary>
Public Sub AS_GenrateTheListofNO_I_240511(ByVal FNo As Long, ByVal TNo As Long, Optional ByVal Perfix As String = "", Optional ByVal SMan As Long = 0, Optional ByVal con2 As ADODB.Connection = Nothing)
On Error GoTo abc_Renamed
Dim errlog As New clsPmsErrorLog
Dim i As Integer
Dim strSQL As String
For i = FNo To TNo
strSQL = ""
If SMan = 0 Then
strSQL = "Insert into temp (dstring) values('" & Replace(Perfix, "'", "''") & i & "')"
Else
strSQL = "Insert into temp (dlong,dstring) values(" & SMan & ",'" & Replace(Perfix, "'", "''") & i & "')"
End If
    con2.Execute(strSQL)
Next
Exit Sub
' Errors here end the sub silently, and rows already inserted stay in temp.
abc_Renamed:
End Sub
End Class
