' Fills the caller's form grid with a report of receipt books issued to parties between two dates,
' one row per issue, grouped by party name. Each issue row counts the numbers in its From to To
' range. It then queries the money table by collector code and series prefix for the amount
' collected and the distinct receipt numbers used, and shows a balance of issued minus used.
' Running counters hold per-party subtotals, written when the next party starts and once after the
' loop, plus a grand total of party count and amount. The heading uses the class-level cdt1 and
' cdt2 set by the main routine, while the query uses the passed date strings.
Imports ADODB
Partial Public Class EvneVex
    Public Sub SK_MReceiptDetail_100710(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_TPcode As Object, ByVal P_TParty As String, ByVal p_S1 As Object, Optional ByVal LetterFormat As Integer = 0)

        ' Any failing statement is skipped, so a bad value leaves the variable it was meant to set
        ' unchanged and the report carries on.
        On Error Resume Next
        Dim J As Object, i As Object
        Dim MsgTitle As String
        Dim Qty1, Qty2, Qty3 As Double, bcode As Long, temptotal As Double
        Dim recept1 As String = ""
        Dim cnt, PrsNo As Integer, eRr As New clsPmsErrorLog
        Dim DTotal As Double, DTotal1 As Double
        Dim totrec1 As Integer = 0, TotalRec As Integer = 0, snos As Integer = 0, snoc As Integer = 0, totrec As Integer = 0, totrec2 As Integer = 0, J1 As Integer, UsedCnt As Integer
        Dim pSno As String, pSno1 As String, Pcode, guru, recieptdet, codestr1, codestr2, num1 As String, codestr3, PrevParty As String
        Dim Totalrec2, issueamt, amount, recno1 As Double
        Dim CnS As Connection = New ADODB.Connection
        CnS.Open(constring)
        Dim RsReport As Recordset = New ADODB.Recordset
        Dim rs1 As Recordset = New ADODB.Recordset
        Dim rs2 As Recordset = New ADODB.Recordset
        ' A LetterFormat of 0 shows the form and the progress window; any other value builds the
        ' grid on a hidden form.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "Salesman Manual Receipt Bills Detail From : " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")
        myform.Text = "|| Salesman Manual Receipt Bills Detail ||"
        Dim ProgMsg As String = "Gathering Information", ProgMax As Long = 2000, ProgVal As Long = 1
        MsgTitle = "Salesman Manual Receipt Bills Detail From : " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")
        totrec1 = 0
        With myform
            .MSHFlexGrid1.Clear()
            ' Row 0 is the header and row 1 stays blank, because every data row is added at the
            ' current Rows count, starting at index 2.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(8)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "SALESMAN")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "DATE")
            .MSHFlexGrid1.set_ColWidth(1, 1100)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "ISSUE DETAIL")
            .MSHFlexGrid1.set_ColWidth(2, 2000)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "N BILLS")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "USED")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "BALANCE")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "AMT")
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "RECEIPT NO")
            .MSHFlexGrid1.set_ColWidth(7, 3000)
            .MSHFlexGrid1.set_ColAlignment(7, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 1)
        End With
        codestr1 = "SELECT party.pname As Party , Party.Pcode As Pcode, MReceiptissue.Issuedate As Issuedate, MReceiptissue.SeriesName As RSeries, MReceiptissue.Fromno As FNo, MReceiptissue.Tono As Tno,MReceiptissue.seriesName as recept FROM (MReceiptissue INNER JOIN party ON MReceiptissue.Pcode = party.pcode)"
        ' p_Dt1 and p_Dt2 go inside # delimiters as date literals, and P_TPcode must be a
        ' comma-separated list of party codes for the In clause.
        codestr1 = codestr1 & "Where MReceiptissue.Issuedate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And party.pcode In (" & P_TPcode & ")"
        ' Rows must come sorted by party name, because the loop starts a new group only when the
        ' name differs from the previous row's.
        codestr1 = codestr1 & " Order By Party.Pname"
        RsReport = Nothing
        RsReport = New Recordset
        ' Cursor type 3 is a static cursor, which gives a true RecordCount; a forward-only cursor
        ' would report -1 and the report would be skipped.
        RsReport.Open(codestr1, CnS, 3)
        cnt = RsReport.RecordCount()
        ProgMax = cnt + 3
        ProgVal = 1
        If LetterFormat = 0 Then
            PrsNo = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", MsgTitle)
        End If
        If cnt > 0 Then
            With myform
                Do While RsReport.EOF <> True
                    Totalrec2 = 0
                    DTotal = 0
                    pSno1 = ""
                    num1 = ""
                    Pcode = RsReport.Fields("Party").Value
                    ' A change of name closes the previous party's group; on the first row
                    ' PrevParty is empty, so this branch always runs.
                    If Pcode <> PrevParty Then
                        ' snoc still holds the previous party's collected amount here, so it is
                        ' added to the grand total before being reset below; on the first row it
                        ' adds 0.
                        snos = snos + snoc
                        TotalRec = TotalRec + 1
                        ' A subtotal row is written only when the previous party had two or more
                        ' issue rows; a single row is its own total.
                        If totrec > 1 Then

                            J1 = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = J1 + 1
                            .MSHFlexGrid1.row = J1
                            .MSHFlexGrid1.col = 0
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(J1, 0, "TOTAL : ")

                            .MSHFlexGrid1.row = J1
                            .MSHFlexGrid1.col = 3
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(J1, 3, Val(Qty1))

                            .MSHFlexGrid1.row = J1
                            .MSHFlexGrid1.col = 4
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(J1, 4, Format$(Val(Qty2), "########0.00"))

                            .MSHFlexGrid1.row = J1
                            .MSHFlexGrid1.col = 5
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(J1, 5, Format$(Val(.MSHFlexGrid1.get_TextMatrix(J1, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(J1, 4)), "########0.00"))

                            .MSHFlexGrid1.row = J1
                            .MSHFlexGrid1.col = 6
                            .MSHFlexGrid1.cellfontbold = True
                            .MSHFlexGrid1.set_TextMatrix(J1, 6, Format$(Val(snoc), "#######0.00"))

                        End If

                        J1 = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = J1 + 1
                        .MSHFlexGrid1.set_TextMatrix(J1, 0, RsReport.Fields("Party").Value)

                        .MSHFlexGrid1.Row = J1
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        Qty1 = 0
                        DTotal1 = 0
                        totrec = 0
                        totrec2 = totrec2 + 1
                        snoc = 0
                        Qty2 = 0
                    Else
                        ' Further issues for the same party get a new row without repeating the
                        ' name in column 0.
                        J1 = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = J1 + 1
                    End If
                    PrevParty = RsReport.Fields("Party").Value
                    ' ToString turns a null field into an empty string, so a missing series, From
                    ' or To number becomes "" and Val gives 0.
                    If RsReport.Fields("RSeries").Value.ToString <> "" Then
                        recieptdet = RsReport.Fields("RSeries").Value
                    Else
                        recieptdet = ""
                    End If
                    If RsReport.Fields("Fno").Value.ToString <> "" Then
                        codestr2 = RsReport.Fields("Fno").Value
                    Else
                        codestr2 = ""
                    End If
                    If RsReport.Fields("Tno").Value.ToString <> "" Then
                        codestr3 = RsReport.Fields("Tno").Value
                    Else
                        codestr3 = ""
                    End If
                    ' For series A with From 101 and To 150, this gives "A101 - A150", and the
                    ' loop below runs 50 times, so DTotal ends at 50.
                    pSno1 = recieptdet & Val(codestr2) & " - " & recieptdet & Val(codestr3)

                    For J = Val(codestr2) To Val(codestr3)
                        recno1 = recieptdet & Val(J)
                        If LTrim(RTrim(recno1)) <> "" Then

                            If num1 = "" Then
                                num1 = "'" & recno1 & "'"
                            Else
                                num1 = num1 & "," & "'" & recno1 & "'"
                            End If
                        End If

                        ' DTotal counts this row's numbers, Qty1 adds to the party subtotal and
                        ' Qty3 keeps counting across all parties.
                        DTotal = Val(DTotal) + 1
                        Qty1 = Val(Qty1) + 1
                        Qty3 = Val(Qty3) + 1
                    Next
                    ' When Pcode or the series is empty, bcode and recept1 keep the previous row's
                    ' values for the queries below.
                    If RsReport.Fields("Pcode").Value.ToString <> "" Then
                        bcode = RsReport.Fields("Pcode").Value
                    End If
                    If RsReport.Fields("recept").Value.ToString <> "" Then
                        recept1 = RsReport.Fields("recept").Value
                    End If
                    ' The money query matches the party code as collector and any receipt number
                    ' starting with the series, with no date filter; doubled quotes keep the
                    ' series inside the LIKE literal.
                    p_S1 = "SELECT sum(moneydetail.cramount)as amount,count(money.mrecno) as used FROM [Money] LEFT JOIN moneydetail ON moneydetail.mno=[money].mno WHERE money.collectedby=(" & bcode & ") and money.MRecno like ('" & Replace(recept1, "'", "''") & "%') "

                    rs2 = Nothing
                    rs2 = New Recordset
                    rs2.Open(p_S1, CnS, 3)
                    Totalrec2 = rs2.RecordCount()
                    If Totalrec2 > 0 Then rs2.MoveFirst()
                    ' When no money row matches, SUM returns Null and the assignment fails and is
                    ' skipped, so amount stays at this 0.
                    amount = 0
                    amount = rs2.Fields("amount").Value
                    issueamt = rs2.Fields("used").Value
                    If IsNothing(rs2) = False Then
                        If rs2.State = 1 Then rs2.Close()
                        rs2 = Nothing
                    End If
                    DTotal1 = DTotal1 + Val(Totalrec2)
                    temptotal = temptotal + Val(Totalrec2)
                    'main row data
                    .MSHFlexGrid1.set_TextMatrix(J1, 1, Format(RsReport.Fields("Issuedate").Value, "dd/MM/yy"))
                    .MSHFlexGrid1.set_TextMatrix(J1, 2, pSno1)
                    .MSHFlexGrid1.set_TextMatrix(J1, 3, Val(DTotal))
                    .MSHFlexGrid1.set_TextMatrix(J1, 6, Format$(Val(amount), "#######0.00"))
                    ' snoc gathers collected amounts for the current party; it becomes the
                    ' subtotal's AMT and is later added to snos.
                    snoc = snoc + amount

                    ' DISTINCT counts each receipt number once, even when it has several
                    ' moneydetail lines.
                    pSno = "SELECT distinct(money.MRecno) as recept FROM [Money] LEFT JOIN moneydetail ON moneydetail.mno=[money].mno WHERE money.collectedby=(" & bcode & ") and money.MRecno like ('" & Replace(recept1, "'", "''") & "%') "
                    rs1 = Nothing
                    rs1 = New Recordset
                    rs1.Open(pSno, CnS, 3)
                    UsedCnt = rs1.RecordCount()

                    .MSHFlexGrid1.set_TextMatrix(J1, 4, Val(UsedCnt).ToString)
                    ' Balance is read back from the text in columns 3 and 4; with 50 issued and 12
                    ' used it shows 38.
                    .MSHFlexGrid1.set_TextMatrix(J1, 5, Val(.MSHFlexGrid1.get_TextMatrix(J1, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(J1, 4)))

                    If UsedCnt > 0 Then rs1.MoveFirst()
                    For i = 0 To UsedCnt - 1
                        ' The used receipt numbers are joined with a trailing comma, such as
                        ' "A101,A102,", and guru is cleared after being written.
                        guru = guru & rs1.Fields("recept").Value & ","
                        rs1.MoveNext()
                    Next
                    If IsNothing(rs1) = False Then
                        If rs1.State = 1 Then rs1.Close()
                        rs1 = Nothing
                    End If
                    .MSHFlexGrid1.set_TextMatrix(J1, 7, guru)
                    guru = ""

                    ' Qty2 adds up the used counts for the party subtotal; totrec counts this
                    ' party's issue rows for the subtotal test.
                    Qty2 = Qty2 + UsedCnt
                    totrec = totrec + 1

                    ProgMsg = Pcode
                    RsReport.MoveNext()
                Loop
                ' The last party's amount is added here, because no name change follows it inside
                ' the loop.
                snos = snos + snoc

                If totrec > 1 Then
                    J1 = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = J1 + 1

                    .MSHFlexGrid1.row = J1
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(J1, 0, "TOTAL : ")

                    .MSHFlexGrid1.row = J1
                    .MSHFlexGrid1.col = 3
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(J1, 3, Format$(Val(Qty1), "#######0.00"))

                    .MSHFlexGrid1.row = J1
                    .MSHFlexGrid1.col = 4
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(J1, 4, Format$(Val(Qty2), "######0.00"))

                    .MSHFlexGrid1.row = J1
                    .MSHFlexGrid1.col = 5
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(J1, 5, Format$(Val(.MSHFlexGrid1.get_TextMatrix(J1, 3)) - Val(.MSHFlexGrid1.get_TextMatrix(J1, 4)), "######0.00"))

                    .MSHFlexGrid1.row = J1
                    .MSHFlexGrid1.col = 6
                    .MSHFlexGrid1.cellfontbold = True
                    .MSHFlexGrid1.set_TextMatrix(J1, 6, Format$(Val(snoc), "######0.00"))

                End If

                ' One blank row separates the grand total, which shows the number of party groups
                ' in column 0 and the summed amount in column 6, both in yellow cells.
                If totrec > 0 Then
                    J1 = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = J1 + 1
                    J1 = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = J1 + 1
                    .MSHFlexGrid1.Row = J1
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(J1, 0, "G TOTAL : " & TotalRec)
                    .MSHFlexGrid1.Col = 6
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.Row = J1
                    .MSHFlexGrid1.set_TextMatrix(J1, 6, Format$(Val(snos), "######0.00"))
                End If
            End With

        End If
        If IsNothing(RsReport) = False Then
            If RsReport.State = 1 Then RsReport.Close()
            RsReport = Nothing
        End If

        With myform
            ' An extra empty row is added at the end, and the first data row is selected with row
            ' 0 fixed as the header.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
        End With

        ' The form caption and up to 200 characters of the heading are written to the user log
        ' under the login operator.
        WriteUserlog(myform.Text, Mid$(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' PrsNo is still 0 when LetterFormat is not 0, because the progress window was opened only
        ' for format 0.
        SK_ModGlobal.pmsCloseProcess(PrsNo)
        ' This only drops the method's own reference; the caller's form and its filled grid
        ' remain.
        myform = Nothing

        CnS.Close()
        RsReport = Nothing
        rs1 = Nothing
        rs2 = Nothing
        GC.Collect()
    End Sub

End Class
