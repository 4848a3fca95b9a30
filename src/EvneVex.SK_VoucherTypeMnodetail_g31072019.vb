' Builds a voucher register in a grid on the given form, with one block per voucher type in the
' selection and date range. Each block lists journal lines, adds a bold subtotal when a type has
' several lines, and a yellow grand total follows when more than one type was printed. The type
' list comes from Rpt_CmdT over the selection, and each type's Entype picks which lines are
' queried. Running totals are summed from the formatted cell text. Headings and the caption are
' written after filling, and the form's Show call runs only at the end.
Imports System.Drawing

Partial Public Class EvneVex
    ''' <summary>
    ''' cdt1 and cdt2 are used only for captions; p_Dt1 and p_Dt2 are the query dates, and
    ''' P_TSalesman feeds the Type IN list through Rpt_Items and Rpt_Marks.
    ''' </summary>
    Public Sub SK_VoucherTypeMnodetail_g31072019(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_TSalesman As Object, ByVal LoginOperator As String)
        ' Failing statements are skipped; only the type-list open is checked through Err.
        On Error Resume Next
        Dim mproc As Integer
        Dim MCn As New ADODB.Connection
        MCn.Open(constring)

        Dim rs_output As New ADODB.Recordset
        Dim rs_output1 As New ADODB.Recordset
        Dim MRecCnt As Integer

        Dim P_Query, P_Report_Name As String

        Dim P_Query6, P_Query7 As String
        Dim VchType, vchtyp As String
        Dim Pcode As String
        Dim Cramt As Double
        Dim Dramt As Double
        Dim LTot As Integer
        Dim t1, t2 As Double
        Dim T3, T4 As Double
        Dim Gt1, Gt2 As Double
        Dim Gt3, Gt4 As Double
        Dim ActRowCnt, VchCnt, iRecCnt As Integer
        Dim oRecCnt, TVchCnt As Long
        Dim Acrowcnt As Long
        Dim SqlText, SqlVchSel As String
        Dim SREMARKS, P2_Query As String
        Dim ReportHeader, ProcMessage As String
        Dim vE As Integer
        Dim GT As Integer
        Dim Mtyp, RYR As String
        Dim DrAmount, CrAmount As Double
        Dim Ea As Integer

        With myform

            ' Row 0 is the header and row 1 is left blank, so lines are appended from row 2;
            ' alignment 1 is left-centred and 7 right-centred for the two amount columns.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.Cols = 6

            .MSHFlexGrid1.TextMatrix(0, 0) = "VOUCHER TYPE / NO"
            .MSHFlexGrid1.ColWidth(0) = 2200
            .MSHFlexGrid1.ColAlignmentFixed(0) = 1
            .MSHFlexGrid1.ColAlignment(0) = 1

            .MSHFlexGrid1.TextMatrix(0, 1) = "DATE"
            .MSHFlexGrid1.ColWidth(1) = 1100
            .MSHFlexGrid1.ColAlignmentFixed(1) = 1
            .MSHFlexGrid1.ColAlignment(1) = 1

            .MSHFlexGrid1.TextMatrix(0, 2) = "PARTY NAME"
            .MSHFlexGrid1.ColWidth(2) = 2700
            .MSHFlexGrid1.ColAlignmentFixed(2) = 1
            .MSHFlexGrid1.ColAlignment(2) = 1

            .MSHFlexGrid1.TextMatrix(0, 3) = "CR AMT"
            .MSHFlexGrid1.ColWidth(3) = 1500
            .MSHFlexGrid1.ColAlignmentFixed(3) = 7
            .MSHFlexGrid1.ColAlignment(3) = 7


            .MSHFlexGrid1.TextMatrix(0, 4) = "DR AMT"
            .MSHFlexGrid1.ColWidth(4) = 1500
            .MSHFlexGrid1.ColAlignmentFixed(4) = 7
            .MSHFlexGrid1.ColAlignment(4) = 7

            .MSHFlexGrid1.TextMatrix(0, 5) = "REMARKS"
            .MSHFlexGrid1.ColWidth(5) = 3000
            .MSHFlexGrid1.ColAlignmentFixed(5) = 1
            .MSHFlexGrid1.ColAlignment(5) = 1

        End With
        ' P2_Query first holds the type-list query and is reused below as the first half of the
        ' Entype 3 union, after this recordset is already open.
        P2_Query = "Select Distinct Type As vchtype From Mjournal Where Type in (" & Rpt_Marks(Rpt_Items(P_TSalesman)) & ") and mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

        rs_output1 = Nothing

        rs_output1 = New ADODB.Recordset
        Err.Clear()
        ' 3 and -1 are the ADODB values for a static cursor and an unspecified lock; Err was
        ' cleared just before, so a failure here shows its message, closes the connection and ends
        ' the routine.
        rs_output1.Open(Rpt_CmdT(MCn, P2_Query, Rpt_Items(P_TSalesman)), , 3, -1)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If MCn.State = 1 Then MCn.Close()
            Exit Sub
        End If
        While rs_output1.EOF = False


            rs_output = Nothing

            rs_output = New ADODB.Recordset
            ' The outer type name looks up its Vchtype row with single quotes doubled; a null
            ' Entype leaves vE at 0.
            rs_output.Open("Select * From Vchtype Where VchName = '" & Replace(rs_output1!vchtype & "", "'", "''") & "'", MCn, 3, -1)
            If IsDBNull(rs_output!type) = False Then
                RYR = rs_output!type
            Else
                RYR = ""
            End If
            vE = 0
            If IsDBNull(rs_output!entype) = False Then
                vE = rs_output!entype
            End If
            If IsNothing(rs_output) = False Then
                If rs_output.State = 1 Then
                    rs_output.Close()
                End If
                rs_output = Nothing
            End If

            ' Entype 1 lists lines with a zero debit, 2 lines with a zero credit, and 3 the UNION
            ' of both, which merges identical rows and is sorted once by date and voucher number.
            If vE = 1 Then ''only krama

                SqlVchSel = "Select Mjournal.Mno As mno , Mjournal.Mdate As mdate ,Party.Pname As Party, Mjournaldetail.Dramount As DrAmount , Mjournaldetail.Cramount As CrAmount, mjournal.narration as remarks From Mjournal,Mjournaldetail,Party Where Mjournal.Mno = Mjournaldetail.Mno And Mjournaldetail.Pcode = Party.Pcode And Val(Mjournaldetail.Dramount) = '0' And Mjournaldetail.Type = '" & Replace(rs_output1!vchtype & "", "'", "''") & "' And  Mjournal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# order By Mjournal.Mdate,Mjournal.Mno"
            ElseIf vE = 2 Then ''only palu

                SqlVchSel = "Select Mjournal.Mno As mno , Mjournal.Mdate As mdate ,Party.Pname As Party, Mjournaldetail.Cramount As CrAmount,Mjournaldetail.dramount As DrAmount, mjournal.narration as remarks From Mjournal,Mjournaldetail,Party Where Mjournal.Mno = Mjournaldetail.Mno And Mjournaldetail.Pcode = Party.Pcode And Val(Mjournaldetail.cramount) = '0' And  Mjournaldetail.Type = '" & Replace(rs_output1!vchtype & "", "'", "''") & "' And Mjournal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# order By Mjournal.Mdate,Mjournal.Mno"

            ElseIf vE = 3 Then ''both
                P2_Query = "Select Mjournal.Mno As mno , Mjournal.Mdate As mdate ,Party.Pname As Party, Mjournaldetail.Cramount As CrAmount ,Mjournaldetail.Dramount As DrAmount , mjournal.narration as remarks From Mjournal,Mjournaldetail,Party Where Mjournal.Mno = Mjournaldetail.Mno And Mjournaldetail.Pcode = Party.Pcode And Val(Mjournaldetail.Dramount) = '0' And  Mjournaldetail.Type = '" & Replace(rs_output1!vchtype & "", "'", "''") & "' And Mjournal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                P_Query7 = "Select Mjournal.Mno As mno , Mjournal.Mdate As mdate , Party.Pname As Party,Mjournaldetail.Cramount As CrAmount,Mjournaldetail.dramount As DrAmount, mjournal.narration as remarks From Mjournal,Mjournaldetail,Party Where Mjournal.Mno = Mjournaldetail.Mno And Mjournaldetail.Pcode = Party.Pcode And Val(Mjournaldetail.cramount) = '0' And  Mjournaldetail.Type = '" & Replace(rs_output1!vchtype & "", "'", "''") & "' And Mjournal.Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"

                SqlVchSel = P2_Query & " Union " & P_Query7 & " Order By mdate,Mno"
            End If


            rs_output = Nothing

            rs_output = New ADODB.Recordset
            rs_output.Open(SqlVchSel, MCn, 3, -1)

            ' The static cursor makes RecordCount the real line count, so a type with no lines in
            ' the period prints nothing.
            MRecCnt = rs_output.RecordCount

            ' For any Entype outside 1 to 3, SqlVchSel is not rebuilt and can still hold the
            ' previous type's query, so the range check keeps such a type out of the grid.
            If MRecCnt > 0 And vE >= 1 And vE <= 3 Then

                ActRowCnt = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = ActRowCnt + 1
                myform.MSHFlexGrid1.TextMatrix(ActRowCnt, 0) = rs_output1!vchtype
                myform.MSHFlexGrid1.Row = ActRowCnt
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                ' Ea counts types that printed a block; t1 and T3 restart per type, while t2 and
                ' T4 keep summing across types for the grand total.
                Ea = Ea + 1
                VchCnt = 0

                t1 = 0
                T3 = 0
                Gt1 = 0
                vchtyp = ""

                Do While rs_output.EOF = False
                    ' AbsolutePosition restarts at 1 in each type's recordset, so the progress
                    ' display is opened at the first line of every type and mproc keeps the newest
                    ' handle; at later lines a True status closes both recordsets and the
                    ' connection and leaves before the form is shown.
                    iRecCnt = rs_output.AbsolutePosition
                    oRecCnt = iRecCnt

                    ReportHeader = "Multi Type Voucher Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                    If Val(oRecCnt) = 1 Then
                        mproc = pmsSetProcess("Please Wait !!! Preparing Report.....", ReportHeader)
                    Else
                        If pmsProcessStatus(mproc, "") = True Then
                            rs_output.Close()
                            rs_output1.Close()
                            MCn.Close()
                            Exit Sub
                        End If
                    End If

                    ProcMessage = "Gathering Information....."
                    ActRowCnt = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = ActRowCnt + 1

                    ' Fields are read by name, so the swapped column order of the Entype 1 query
                    ' does not matter; null values leave their cells empty.
                    If IsDBNull(rs_output!Mno) = False Then
                        myform.MSHFlexGrid1.TextMatrix(ActRowCnt, 0) = rs_output!Mno
                    End If
                    If IsDBNull(rs_output!Mdate) = False Then
                        myform.MSHFlexGrid1.TextMatrix(ActRowCnt, 1) = Format(rs_output!Mdate, "dd/MM/yy")
                    End If
                    If IsDBNull(rs_output!Party) = False Then
                        myform.MSHFlexGrid1.TextMatrix(ActRowCnt, 2) = rs_output!Party
                    End If
                    If IsDBNull(rs_output!CrAmount) = False Then
                        myform.MSHFlexGrid1.TextMatrix(ActRowCnt, 3) = Format(rs_output!CrAmount, "########0.00")
                    End If
                    If IsDBNull(rs_output!drAmount) = False Then
                        myform.MSHFlexGrid1.TextMatrix(ActRowCnt, 4) = Format(rs_output!drAmount, "########0.00")
                    End If
                    If IsDBNull(rs_output!remarks) = False Then
                        myform.MSHFlexGrid1.TextMatrix(ActRowCnt, 5) = rs_output!remarks
                    End If

                    ' Totals are taken from the cell text: a debit of 250 shows as 250.00 and Val
                    ' reads it back as 250, while an empty cell adds 0.
                    t1 = Val(t1) + Val(myform.MSHFlexGrid1.TextMatrix(ActRowCnt, 3))
                    t2 = Val(t2) + Val(myform.MSHFlexGrid1.TextMatrix(ActRowCnt, 3))
                    T3 = Val(T3) + Val(myform.MSHFlexGrid1.TextMatrix(ActRowCnt, 4))
                    T4 = Val(T4) + Val(myform.MSHFlexGrid1.TextMatrix(ActRowCnt, 4))


                    VchCnt = VchCnt + 1
                    rs_output.MoveNext()
                Loop

                ' A single-line type gets no TOTAL row; with more lines, a bold row carries its
                ' credit and debit subtotals.
                If VchCnt > 1 Then
                    ActRowCnt = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = ActRowCnt + 1
                    myform.MSHFlexGrid1.Row = ActRowCnt
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.TextMatrix(ActRowCnt, 0) = "TOTAL : "

                    myform.MSHFlexGrid1.Row = ActRowCnt
                    myform.MSHFlexGrid1.Col = 3
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.TextMatrix(ActRowCnt, 3) = Format(Val(t1), "########0.00")

                    myform.MSHFlexGrid1.Row = ActRowCnt
                    myform.MSHFlexGrid1.Col = 4
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.TextMatrix(ActRowCnt, 4) = Format(Val(T3), "########0.00")

                End If

            End If

            If IsNothing(rs_output) = False Then
                If rs_output.State = 1 Then
                    rs_output.Close()
                End If
                rs_output = Nothing
            End If
            rs_output1.MoveNext()
        End While

        ' The grand total needs at least two printed types; a blank spacer row comes before the
        ' yellow GRAND TOTAL row.
        If Ea > 1 Then

            ActRowCnt = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = ActRowCnt + 1

            ActRowCnt = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = ActRowCnt + 1
            myform.MSHFlexGrid1.TextMatrix(ActRowCnt, 0) = "GRAND TOTAL : "

            myform.MSHFlexGrid1.Row = ActRowCnt
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            myform.MSHFlexGrid1.TextMatrix(ActRowCnt, 3) = Format(Val(t2), "########0.00")

            myform.MSHFlexGrid1.Row = ActRowCnt
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            myform.MSHFlexGrid1.TextMatrix(ActRowCnt, 4) = Format(Val(T4), "########0.00")

            myform.MSHFlexGrid1.Row = ActRowCnt
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        End If

        If IsNothing(rs_output1) = False Then
            If rs_output1.State = 1 Then
                rs_output1.Close()
            End If
            rs_output1 = Nothing
        End If

        ' One trailing empty row is added and row 0 is fixed as the header.
        ActRowCnt = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = ActRowCnt + 1
        If (myform.MSHFlexGrid1.Rows) > 1 Then
            myform.MSHFlexGrid1.FixedRows = 1
        Else
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.FixedRows = 1
        End If

        ' The title and the bold caption are set only after filling, and then the form is shown.
        myform.Text = "|| Multi Type Voucher (Other Report) ||"
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "Multi Type Voucher Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Show()

        ' The progress display held in mproc is closed, then the local references are released and
        ' a collection is forced.
        Call pmsCloseProcess(mproc)

        myform = Nothing
        MCn.Close()
        rs_output = Nothing
        rs_output1 = Nothing
        GC.Collect()

    End Sub
End Class
