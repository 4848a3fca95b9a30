' Builds the replacement-out register in a grid on the supplied form. It queries replaceout rows
' joined to party name, address and city for a date range and a list of party codes, writes one
' grid row per record, then adds a yellow totals row and a user-log entry. ReplOutRegister_MAIN
' gathers the inputs and calls it with dates formatted MM/dd/yyyy and the chosen party codes as a
' comma-separated list. The ADODB connection is opened here and closed on each way out.
' LetterFormat 0 shows the form and a progress dialog the operator can cancel; any other value
' hides the form and skips the dialog.
Imports ADODB

Partial Public Class EvneVex

    ''' <summary>
    ''' cdt1 and cdt2 only set the heading and log text, while the query filters on the string forms
    ''' p_Dt1 and p_Dt2; the MAIN routine passes the same range in both.
    ''' </summary>
    Public Sub ReplOutRegister(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TCOM As Object, ByVal P_RT As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal LetterFormat As Integer = 0)

        ' With errors resumed, a failing field read or grid call leaves that step undone and
        ' processing goes on; only the recordset open is checked, through Err.
        On Error Resume Next
        Dim p_err As New clsPmsErrorLog
        Dim mCn As Connection
        mCn = New ADODB.Connection
        mCn.Open(constring)

        ' Index 0 is unused; headings sit in 1 to 13, so grid column c takes mhead(c + 1).
        Dim mhead(13) As String
        Dim P_CNAME As String
        Dim LogStr As String = ""
        Dim SQLstring As String
        SQLstring = ""
        Dim P_PCODE As String = ""

        Dim mRs1 As New ADODB.Recordset

        Dim P_col As Integer
        Dim P_row As Integer = 0
        Dim P_RP As Integer = 0
        Dim msg As Integer

        Dim P_Discount As Double = 0
        Dim P_cstotal As Double = 0
        Dim P_cstax As Double = 0
        Dim P_csdisc As Double = 0
        Dim P_csfright As Double = 0
        Dim P_csroundoff As Double = 0
        Dim P_csGross As Double = 0


        Dim myFrm As Object = myform
        ' Any LetterFormat other than 0 keeps the form hidden and also skips the progress dialog
        ' and its cancel check below.
        If LetterFormat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If


        ' The dates go straight into # delimited literals, so p_Dt1 and p_Dt2 must be text the
        ' database reads as dates. P_TCOM is placed inside IN(...) as a comma-separated code list.
        ' VAL(invno) orders numbers so 9 comes before 10 within a day.
        SQLstring = "SELECT replaceout.*,party.pname AS PNAME,party.city AS CITY, party.address1 AS ADDRESS1 FROM (replaceout LEFT JOIN party ON party.pcode=replaceout.pcode)" & _
                    "WHERE replaceout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND replaceout.pcode IN(" & P_TCOM & ") ORDER BY invdate, VAL(invno)"


        mRs1 = Nothing

        mRs1 = New ADODB.Recordset
        ' Cleared so the check below sees only an error raised by the open.
        Err.Clear()
        ' A static cursor gives a usable RecordCount, which the MoveFirst guards depend on.
        mRs1.Open(SQLstring, mCn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            If mCn.State = ADODB.ObjectStateEnum.adStateOpen Then mCn.Close()
            Exit Sub
        End If
        ' Header row plus one empty data row; the loop adds a row after filling each one, so a
        ' blank row is left below the last record.
        myFrm.MSHFlexGrid1.Rows = 2
        myFrm.MSHFlexGrid1.set_Cols(13)
        myFrm.MSHFlexGrid1.FixedRows = 1


        If mRs1.RecordCount > 0 Then mRs1.MoveFirst()

        myFrm.Text = "Replace Out Report All"
        myFrm.Label3.Font = New Font(myFrm.Label3.Font.name.ToString, myFrm.Label3.Font.size, FontStyle.Bold)
        If cdt1 = h_cdt1 Then
            myFrm.Label3.Text = "Replace Out Report All From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Else
            myFrm.Label3.Text = "Replace Out Report All From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        End If

        mhead(1) = "RPL NO"
        mhead(2) = "RPL DATE"
        mhead(3) = "PARTY NAME"
        mhead(4) = "ADDRESS"
        mhead(5) = "CITY"
        mhead(6) = "AMT"
        mhead(7) = "DISC"
        mhead(8) = "TAX"
        mhead(9) = "CASH DISC"
        mhead(10) = "OTHER ADJ"
        mhead(11) = "ROUND OFF"
        mhead(12) = "GROSS"
        mhead(13) = "REMARKS"


        For P_col = 0 To 12
            myFrm.MSHFlexGrid1.set_TextMatrix(0, P_col, mhead(P_col + 1))
        Next

        myFrm.MSHFlexGrid1.set_ColWidth(0, 1000)
        myFrm.MSHFlexGrid1.set_ColWidth(1, 1100)
        myFrm.MSHFlexGrid1.set_ColWidth(2, 3000)
        myFrm.MSHFlexGrid1.set_ColWidth(3, 3000)
        myFrm.MSHFlexGrid1.set_ColWidth(4, 1500)
        myFrm.MSHFlexGrid1.set_ColWidth(5, 1500)
        myFrm.MSHFlexGrid1.set_ColWidth(6, 1500)
        myFrm.MSHFlexGrid1.set_ColWidth(7, 1500)
        myFrm.MSHFlexGrid1.set_ColWidth(8, 1500)
        myFrm.MSHFlexGrid1.set_ColWidth(9, 1500)
        myFrm.MSHFlexGrid1.set_ColWidth(10, 1500)
        myFrm.MSHFlexGrid1.set_ColWidth(11, 1500)
        myFrm.MSHFlexGrid1.set_ColWidth(12, 3000)

        ' Text columns take alignment 1 and amount columns 5 to 11 take 7, set for both the data
        ' cells and the fixed header.
        myFrm.MSHFlexGrid1.set_ColAlignment(0, 1)
        myFrm.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myFrm.MSHFlexGrid1.set_ColAlignment(1, 1)
        myFrm.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myFrm.MSHFlexGrid1.set_ColAlignment(2, 1)
        myFrm.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myFrm.MSHFlexGrid1.set_ColAlignment(3, 1)
        myFrm.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
        myFrm.MSHFlexGrid1.set_ColAlignment(4, 1)
        myFrm.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
        myFrm.MSHFlexGrid1.set_ColAlignment(5, 7)
        myFrm.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myFrm.MSHFlexGrid1.set_ColAlignment(6, 7)
        myFrm.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myFrm.MSHFlexGrid1.set_ColAlignment(7, 7)
        myFrm.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
        myFrm.MSHFlexGrid1.set_ColAlignment(8, 7)
        myFrm.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myFrm.MSHFlexGrid1.set_ColAlignment(9, 7)
        myFrm.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
        myFrm.MSHFlexGrid1.set_ColAlignment(10, 7)
        myFrm.MSHFlexGrid1.set_ColAlignmentFixed(10, 7)
        myFrm.MSHFlexGrid1.set_ColAlignment(11, 7)
        myFrm.MSHFlexGrid1.set_ColAlignmentFixed(11, 7)
        myFrm.MSHFlexGrid1.set_ColAlignment(12, 1)
        myFrm.MSHFlexGrid1.set_ColAlignmentFixed(12, 1)

        P_Discount = 0
        P_cstotal = 0
        P_cstax = 0
        P_csdisc = 0
        P_csfright = 0
        P_csroundoff = 0
        P_csGross = 0


        P_row = 1
        P_col = 0

        LogStr = "Replace Out Report All From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' msg identifies the progress dialog for the cancel check and for pmsCloseProcess; when
        ' LetterFormat is not 0 it stays 0.
        If LetterFormat = 0 Then msg = pmsSetProcess("Please Wait !!! Preparing Report.....", LogStr)

        If mRs1.RecordCount > 0 Then mRs1.MoveFirst()
        Do While mRs1.EOF = False

            If LetterFormat = 0 Then
                ' A cancel closes the recordset and connection and leaves at once, so the grid
                ' keeps the rows filled so far with no totals row and no user-log entry.
                If pmsProcessStatus(msg, "") Then
                    If mRs1.State = ADODB.ObjectStateEnum.adStateOpen Then mRs1.Close()
                    mRs1 = Nothing
                    mCn.Close()
                    Exit Sub
                End If
            End If

            myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 0, LTrim(RTrim(mRs1.Fields("invno").Value)))
            myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 1, Format(mRs1.Fields("invdate").Value, "dd/MM/yy"))

            P_PCODE = mRs1.Fields("pcode").Value

            myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 2, mRs1.Fields("pname").Value)
            myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 3, mRs1.Fields("address1").Value)
            myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 4, mRs1.Fields("city").Value)
            ' Each amount is added to its running total as the two-decimal text shown, converted
            ' back to a number, so totals match the displayed figures: 100.50 and 20.25 give
            ' 120.75.
            myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 5, Format(mRs1.Fields("total").Value, "########0.00"))
            P_cstotal = P_cstotal + Format(mRs1.Fields("total").Value, "########0.00")
            myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 6, Format(mRs1.Fields("prodwisediscount").Value, "########0.00"))
            P_Discount = P_Discount + Format(mRs1.Fields("prodwisediscount").Value, "########0.00")
            myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 7, Format(mRs1.Fields("prodwisetax").Value, "########0.00"))
            P_cstax = P_cstax + Format(mRs1.Fields("prodwisetax").Value, "########0.00")
            myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 8, Format(mRs1.Fields("cashdiscount").Value, "########0.00"))
            P_csdisc = P_csdisc + Format(mRs1.Fields("cashdiscount").Value, "########0.00")
            myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 9, Format(mRs1.Fields("frieght").Value, "########0.00"))
            P_csfright = P_csfright + Format(mRs1.Fields("frieght").Value, "########0.00")
            myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 10, Format(mRs1.Fields("roundedoff").Value, "########0.00"))
            P_csroundoff = P_csroundoff + Format(mRs1.Fields("roundedoff").Value, "########0.00")

            myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 11, Format(mRs1.Fields("gross").Value, "########0.00"))
            P_csGross = P_csGross + Format(mRs1.Fields("gross").Value, "########0.00")
            ' ToString turns a database Null into empty text.
            myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 12, mRs1.Fields("remarks").Value.ToString)

            myFrm.MSHFlexGrid1.Rows = myFrm.MSHFlexGrid1.Rows + 1

            P_row = P_row + 1
            P_RP = P_RP + 1

            mRs1.MoveNext()
        Loop

        If IsNothing(mRs1) = False Then
            If mRs1.State = ADODB.ObjectStateEnum.adStateOpen Then mRs1.Close()
            mRs1 = Nothing
        End If


        ' Totals go two rows below the last record, leaving a blank row between. With two records,
        ' rows 1 and 2 are filled and P_row ends at 3 with 4 rows, so totals land on row 4 and
        ' Rows becomes 5. With no records the all-zero totals land on row 2.
        myFrm.MSHFlexGrid1.Rows = myFrm.MSHFlexGrid1.Rows + 1
        P_row = P_row + 1
        ' CellBackColor applies to the current cell, so Row and Col are set before each yellow
        ' highlight.
        myFrm.MSHFlexGrid1.Row = P_row
        myFrm.MSHFlexGrid1.Col = 2
        myFrm.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
        ' Str puts a leading space before a non-negative count, trimmed here so the cell reads
        ' like "Total : 2".
        myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 2, "Total : " & LTrim(RTrim(Str(P_RP))))
        myFrm.MSHFlexGrid1.Row = P_row
        myFrm.MSHFlexGrid1.Col = 5
        myFrm.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
        myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 5, Format(P_cstotal, "########0.00"))
        myFrm.MSHFlexGrid1.Row = P_row
        myFrm.MSHFlexGrid1.Col = 6
        myFrm.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
        myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 6, Format(P_Discount, "########0.00"))
        myFrm.MSHFlexGrid1.Row = P_row
        myFrm.MSHFlexGrid1.Col = 7
        myFrm.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
        myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 7, Format(P_cstax, "########0.00"))
        myFrm.MSHFlexGrid1.Row = P_row
        myFrm.MSHFlexGrid1.Col = 8
        myFrm.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
        myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 8, Format(P_csdisc, "########0.00"))
        myFrm.MSHFlexGrid1.Row = P_row
        myFrm.MSHFlexGrid1.Col = 9
        myFrm.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
        myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 9, Format(P_csfright, "########0.00"))
        myFrm.MSHFlexGrid1.Row = P_row
        myFrm.MSHFlexGrid1.Col = 10
        myFrm.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
        myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 10, Format(P_csroundoff, "########0.00"))
        myFrm.MSHFlexGrid1.Row = P_row
        myFrm.MSHFlexGrid1.Col = 11
        myFrm.MSHFlexGrid1.CellBackColor = Drawing.Color.Yellow
        myFrm.MSHFlexGrid1.set_TextMatrix(P_row, 11, Format(P_csGross, "########0.00"))

        ' Adds one more blank row below the totals.
        myFrm.MSHFlexGrid1.Rows = myFrm.MSHFlexGrid1.Rows + 1


        ' The user log gets the form caption and the first 200 characters of the heading label.
        WriteUserlog(myFrm.Text, Mid(myFrm.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(msg)

        ' Drops only the local reference; the form stays reachable through myform.
        myFrm = Nothing


        mCn.Close()
        mRs1 = Nothing
        GC.Collect()

    End Sub

End Class
