' Lists money receipts dated within the chosen range whose numbers fall in any manual receipt book
' issued to the parties in Sno, grouped by collector in the form's grid. Books are read without a
' date filter, and the range is applied to money.mdate instead. Issued ranges are expanded into
' the shared temp table and then joined to the money tables, so temp must be cleared before
' expansion.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class EvneVex
    Public Sub AS_MReceiptReport_ReceiveDateWise_240511(ByVal Sno As Object, ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String)
        ' Errors are not reported. Each failing statement is skipped and the sub carries on.
        On Error Resume Next
        Dim obj As New clsPmsErrorLog

        Dim con As New ADODB.Connection
        con.Open(constring)

        Dim str1 As String = ""
        Dim dtt1 As Object
        ' Characters 4-5, 1-2 and 9-10 are rearranged so a dd/MM/yyyy argument appears in the
        ' headings as MM/dd/yy. These strings serve display only.
        str1 = Mid(p_Dt1, 4, 2) & "/" & Mid(p_Dt1, 1, 2) & "/" & Mid(p_Dt1, 9, 2)
        dtt1 = Mid(p_Dt2, 4, 2) & "/" & Mid(p_Dt2, 1, 2) & "/" & Mid(p_Dt2, 9, 2)
        Dim exeflg As Object
        Dim rs As ADODB.Recordset
        Dim TotChkAmt As Double
        Dim TotMLRAmt As Double
        Dim ChkCount As Long
        Dim GrandChkCount As Long

        ' exeflg is never assigned, so it compares equal to 0 and the form is always shown.
        If exeflg = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "Manual Receipt Issue Report (According to Receive Date)" & " From " & str1 & " To " & dtt1
        myform.Text = "Manual Receipt Issue Report (According to Receive Date)"

        Dim Dispform As Object
        Dim strSql As String
        Dim rsLr As New ADODB.Recordset
        Dim rsMlr As New ADODB.Recordset
        Dispform = myform
        strSql = ""
        ' There is no issue-date filter here, so every book issued to these parties is expanded.
        ' Sno goes into the IN list as it stands, so it must already be a comma-separated list of
        ' party codes.
        strSql = "SELECT MReceiptissue.Issueno, MReceiptissue.Issuedate, MReceiptissue.Pcode, MReceiptissue.SeriesName, MReceiptissue.Fromno, MReceiptissue.Tono,party.pname " & _
                    "From party left outer join MReceiptissue " & _
                    " on MReceiptissue.pcode=party.pcode" & _
                    " WHERE (MReceiptissue.Pcode IN (" & Sno & "))"
        If rsLr.State = 1 Then rsLr.Close()
        rsLr.Open(strSql, con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dispform.Show()

        TotChkAmt = 0
        TotMLRAmt = 0
        ChkCount = 0
        GrandChkCount = 0

        ' With no issued books the sub returns before clearing temp, leaving temp and the grid
        ' unchanged.
        If rsLr.RecordCount = 0 Then rsLr.Close() : con.Close() : Exit Sub

        ' Clearing temp first keeps receipt numbers from an earlier run out of the join below.
        con.Execute("Delete * from [temp]")

        'CLUB BY ISSUEEE
        Do While Not rsLr.EOF
            ' Each book's from-to range becomes temp rows prefixed with its series name. Passing 0
            ' as the party code leaves dlong empty.
            AS_GenrateTheListofNO_I_240511(rsLr.Fields("fromno").Value, rsLr.Fields("tono").Value, IIf(IsDBNull(rsLr.Fields("SeriesName").Value) = True, "", rsLr.Fields("SeriesName").Value), 0, con)
            rsLr.MoveNext()
        Loop

        rsLr.MoveFirst()
        rs = New ADODB.Recordset()

        Dim strMlr As String = ""

        Dim headstr As String = ""

        Dim chkno As String = ""

        Dim lastname As String = ""

        Dim i As Integer = 0

        ' The inner join on temp.dstring = money.MRecno keeps only receipts numbered inside an
        ' issued book. The date range filters money.mdate, and only Cr detail lines are read. The
        ' dates are parsed by Convert.ToDateTime and written as #MM/dd/yyyy# literals. Ordering by
        ' collector and then mno keeps each collector's rows contiguous, which the grouping loop
        ' relies on.
        strMlr = "SELECT money.mno, money.mdate, moneydetail.cramount, party_1.pname, " & _
                "money.narration,  party.pname as sman, temp.dstring, " & _
                "[money].mop,[money].mopdate,[money].mopno,[money].mopbank,[money].moppay,[money].cleardate " & _
                "FROM ((temp INNER JOIN ([money] LEFT JOIN moneydetail ON money.mno = moneydetail.mno) ON temp.dstring = money.MRecno) LEFT JOIN party ON money.Collectedby = party.pcode) LEFT JOIN party AS party_1 ON moneydetail.pcode = party_1.pcode " & _
                "where [money].mdate between #" & Format(Convert.ToDateTime(p_Dt1), "MM/dd/yyyy") & "# and # " & Format(Convert.ToDateTime(p_Dt2), "MM/dd/yyyy") & "# and moneydetail.acctype='Cr' " & _
                "Order by party.pname,[money].mno"

        If rsMlr.State = 1 Then rsMlr.Close()
        rsMlr.Open(strMlr, con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        headstr = "Manual Receipt Issue Report (According To Received Date) From " & str1 & " To  " & dtt1

        If exeflg = 0 Then
        Else
        End If

        If rsMlr.RecordCount > 0 Then

            Dim maxnum As Long = rsMlr.RecordCount + 1
            Dim mynum As Long = 1
            Dim Dispname As String
            Dispname = "Gathering Information....."


            With Dispform.MSHFlexGrid1
                .FixedCols = 0
                .FixedRows = 1

                Do While Not rsMlr.EOF
                    ' A header row opens when the collector changes. A null collector forms the
                    ' group BLANK, and since lastname starts empty, the first row always opens a
                    ' group.
                    If lastname = "" Or lastname <> IIf(IsDBNull(rsMlr.Fields("sman").Value) = True, "BLANK", rsMlr.Fields("sman").Value) Then

                        .Rows = .Rows + 1
                        .set_TextMatrix(.Rows - 1, 0, IIf(IsDBNull(rsMlr.Fields("sman").Value) = True, "BLANK", rsMlr.Fields("sman").Value))
                        .Row = .Rows - 1
                        .Col = 0
                        .CellBackColor = Color.Yellow
                        .CellFontBold = True

                        lastname = IIf(IsDBNull(rsMlr.Fields("sman").Value) = True, "BLANK", rsMlr.Fields("sman").Value)

                        ChkCount = 0

                        GrandChkCount = GrandChkCount + 1

                    End If
                    .Rows = .Rows + 1
                    .set_TextMatrix(.Rows - 1, 0, CStr(rsMlr.Fields("dstring").Value))


                    .set_TextMatrix(.Rows - 1, 1, rsMlr.Fields("mno").Value)
                    .set_TextMatrix(.Rows - 1, 2, Format(rsMlr.Fields("mdate").Value, "dd/MM/yy"))
                    .set_TextMatrix(.Rows - 1, 3, Format(rsMlr.Fields("cramount").Value, "#0.00"))
                    ' TotChkAmt holds the current group's amount and is reset per group. TotMLRAmt
                    ' keeps adding every row.
                    TotChkAmt = TotChkAmt + rsMlr.Fields("cramount").Value
                    TotMLRAmt = TotMLRAmt + rsMlr.Fields("cramount").Value
                    .set_TextMatrix(.Rows - 1, 4, rsMlr.Fields("pname").Value)
                    Dim narration As String
                    If IsDBNull(rsMlr.Fields("narration").Value) = True Then
                        narration = ""
                    Else
                        narration = rsMlr.Fields("narration").Value
                    End If

                    .set_TextMatrix(.Rows - 1, 5, narration)
                    Dim moptype As String = ""
                    ' Only C and H are mapped. Any other mode leaves column 6 empty.
                    If (rsMlr.Fields("mop").Value) = "C" Then
                        moptype = "CASH"
                    ElseIf (rsMlr.Fields("mop").Value) = "H" Then
                        moptype = "CHEQUE"
                    End If
                    .set_TextMatrix(.Rows - 1, 6, moptype)

                    ' These labels stand in for null or empty payment fields, so a cheque with no
                    ' number still shows MOP No: in its detail text.
                    Dim mopno_str As String = "MOP No: "
                    Dim mopdate_str As String = "MOP Date: "
                    Dim mopbank_str As String = "Bank: "
                    Dim moppay_str As String = "MOP Pay: "
                    Dim mclrdt_str As String = "Clear Date: "
                    If Not IsDBNull(rsMlr.Fields("mopno").Value) AndAlso rsMlr.Fields("mopno").Value <> "" Then
                        mopno_str = "No: " & rsMlr.Fields("mopno").Value
                    End If

                    If Not IsDBNull(rsMlr.Fields("mopdate").Value) Then
                        mopdate_str = "Date: " & Format(rsMlr.Fields("mopdate").Value, "dd/MM/yy")
                    End If

                    If Not IsDBNull(rsMlr.Fields("mopbank").Value) And rsMlr.Fields("mopbank").Value <> "" Then
                        mopbank_str = "Bank: " & rsMlr.Fields("mopbank").Value
                    End If

                    If Not IsDBNull(rsMlr.Fields("moppay").Value) And rsMlr.Fields("moppay").Value <> "" Then
                        moppay_str = "MOP Pay: " & rsMlr.Fields("moppay").Value
                    End If

                    If Not IsDBNull(rsMlr.Fields("cleardate").Value) Then
                        ' A clear date replaces its label outright, with no Clear Date prefix.
                        mclrdt_str = Format(rsMlr.Fields("cleardate").Value, "dd/MM/yy")
                    End If

                    ' Payment details are written only for cheques.
                    If rsMlr.Fields("mop").Value = "H" Then
                        .set_TextMatrix(.Rows - 1, 7, mopno_str & ", " & mopdate_str & ", " & mopbank_str & ", " & moppay_str & ", " & mclrdt_str)
                    Else
                        .set_TextMatrix(.Rows - 1, 7, "")
                    End If

                    ChkCount = ChkCount + 1
                    ' This reads one row ahead. At EOF newname stays empty, which differs from the
                    ' current group name and so closes the last group.
                    rsMlr.MoveNext()
                    Dim newname As String = ""
                    If rsMlr.EOF Then
                        newname = ""
                    Else
                        newname = (IIf(IsDBNull(rsMlr.Fields("sman").Value) = True, "BLANK", rsMlr.Fields("sman").Value))
                    End If

                    If lastname <> newname Then
                        ' A subtotal row appears only for groups of two or more. Receipts of 100
                        ' and 250 give SMan TOTAL: 2 with 350.00 in column 3.
                        If ChkCount > 1 Then
                            .Rows = .Rows + 1
                            .set_TextMatrix(.Rows - 1, 0, "SMan TOTAL: " & ChkCount)
                            .set_TextMatrix(.Rows - 1, 3, Format(TotChkAmt, "#0.00"))
                            .Row = .Rows - 1
                            .Col = 0
                            .CellFontBold = True
                            .CellFontItalic = True
                            .Col = 3
                            .CellFontBold = True
                            .CellFontItalic = True
                        End If

                        ' Both values are reset even when no subtotal was written, so a single
                        ' receipt never carries into the next group.
                        ChkCount = 0
                        TotChkAmt = 0
                    End If
                Loop

                ' The grand total needs at least two collector groups. Its count is of groups
                ' while its amount covers every receipt, and it sits in the middle of three added
                ' rows.
                If GrandChkCount > 1 Then
                    .Rows = .Rows + 3
                    .set_TextMatrix(.Rows - 2, 0, "GRAND TOTAL: " & GrandChkCount)
                    .set_TextMatrix(.Rows - 2, 3, Format(TotMLRAmt, "#0.00"))
                    .Row = .Rows - 2
                    .Col = 0
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow
                    .Col = 3
                    .CellFontBold = True
                    .CellBackColor = Color.Yellow
                End If

                .FixedCols = 0
                .FixedRows = 1
                .Col = 0
                .Row = 2
            End With

            'End of MLR
        End If

        Dispform = Nothing
        If con.State = 1 Then con.Close()
    End Sub
End Class
