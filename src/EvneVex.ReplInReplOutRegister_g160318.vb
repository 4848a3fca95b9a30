' Builds a two-part register on a caller-supplied form's grid: replace-in records, then
' replace-out records, for a date range and a set of party codes, each section followed by a
' yellow totals row. PartyCodeList reduces the caller's comma-separated codes to numeric text,
' which is pasted into both queries' IN lists. The main routine opens its own ADODB connection. It
' uses one recordset for the two section queries and another for the per-row party lookups. A
' single row cursor moves down the grid so that both sections stack in one sheet. Late-bound form
' access and the Object totals rely on Option Strict Off.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Drawing
Partial Public Class EvneVex
    ''' <summary>
    ''' Returns only the parts of the input that parse as decimals, rejoined with commas. The result
    ''' can be put straight into a SQL IN list, and text parts never reach the query.
    ''' </summary>
    Private Function PartyCodeList(ByVal codes As Object) As String
        Dim result As String = ""
        ' The input is converted with CStr and split on commas, so a single code without commas
        ' yields one part. If no part parses, the result is the empty string.
        For Each part As String In Split(CStr(codes), ",")
            Dim value As Decimal
            ' Only a sign, a decimal point and surrounding white space are allowed, parsed with
            ' the invariant culture. For example " 12, abc,-3.50" keeps 12 and -3.50 and drops
            ' abc.
            If Decimal.TryParse(Trim(part), Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint Or Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite, Globalization.CultureInfo.InvariantCulture, value) Then
                If result <> "" Then result &= ","
                ' Decimal keeps the scale it was parsed with, and invariant formatting always uses
                ' a dot. The example above therefore becomes "12,-3.50" whatever the user's
                ' regional settings are.
                result &= value.ToString(Globalization.CultureInfo.InvariantCulture)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' P_Tcode is cleaned by PartyCodeList before use. The p_Dt1, p_Dt2 and LoginOperator
    ''' parameters are not read in this routine.
    ''' </summary>
    Public Sub ReplInReplOutRegister_g160318(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Tcode As Object, ByVal LoginOperator As String)
        ' Any failing statement is skipped and execution continues with the next line. The loop
        ' guards on recordset State below keep a failed query from producing rows.
        On Error Resume Next

        Dim amount As Object
        Dim sRs As ADODB.Recordset
        Dim item_Srs As ADODB.Recordset
        Dim J As Integer
        Dim pcode As Object
        Dim totdis, totamp, totTRadeDis, totCashdis, TOTAL_frieght, TOTAL_roundoff, TOTAL_gross As Object
        Dim cnt As Integer
        ' This list is computed once and shared by the replace-in and replace-out queries, so both
        ' sections cover the same parties.
        Dim partyCodes As String = PartyCodeList(P_Tcode)
        Dim cn As ADODB.Connection
        cn = New ADODB.Connection
        cn.Open(constring)
        ' The grid is emptied before it is rebuilt, so repeated calls on the same form do not
        ' append to an earlier report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        ' Index 0 is never filled. The headers sit in slots 1 to 14, and the loop below copies
        ' slot J+1 into grid column J.
        Dim gA(0 To 15) As Object

        item_Srs = New ADODB.Recordset
        sRs = New ADODB.Recordset
        ' The dates become Access-style #..# literals from character positions of their text.
        ' Characters 4-5 come first, then 1-2, then 7-10. This gives month-day-year only when the
        ' date converts to text as two-digit day, two-digit month and four-digit year in that
        ' order. Val(creditno) sorts the numbers numerically within a date.
        sRs.Open("select replacein.* from replacein where creditdate between " & "#" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#  and (pcode in(" & partyCodes & ")) order by creditdate,val(creditno)", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        With myform
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(14)
            .MSHFlexGrid1.FixedCols = 0
            ' With a static cursor, RecordCount is known. MoveFirst is called only when there are
            ' rows, because moving on an empty recordset raises an error.
            If sRs.RecordCount > 0 Then
                sRs.MoveFirst()
            End If
            .Text = "Replace In And Replace Out Report"
            .Label3.Text = "Replace In And Replace Out Report " & " From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")

            gA(1) = "REPL NO."
            gA(2) = "REPL DATE"
            gA(3) = "PARTY"
            gA(4) = "ADDRESS"
            gA(5) = "CITY"
            gA(6) = "AMT"
            gA(7) = "DIS."
            gA(8) = "TAX"
            gA(9) = "CASH DIS."
            gA(10) = "OTHER ADJ."
            gA(11) = "ROUND OFF"
            gA(12) = "GROSS"
            gA(13) = "REF. NO."
            gA(14) = "REMARKS"
            ' Row 0 holds the 14 headers, so data rows start below it.
            For J = 0 To 13
                .MSHFlexGrid1.set_TextMatrix(0, J, gA(J + 1))
            Next J

            .MSHFlexGrid1.set_ColWidth(0, 1300)
            .MSHFlexGrid1.set_ColWidth(1, 1200)
            .MSHFlexGrid1.set_ColWidth(2, 3000)
            .MSHFlexGrid1.set_ColWidth(3, 3000)
            .MSHFlexGrid1.set_ColWidth(4, 2600)
            .MSHFlexGrid1.set_ColWidth(5, 2000)
            .MSHFlexGrid1.set_ColWidth(6, 2000)
            .MSHFlexGrid1.set_ColWidth(7, 1600)
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColWidth(9, 1500)
            .MSHFlexGrid1.set_ColWidth(10, 1500)
            .MSHFlexGrid1.set_ColWidth(11, 2000)
            .MSHFlexGrid1.set_ColWidth(12, 2000)
            .MSHFlexGrid1.set_ColWidth(13, 2000)
            ' Alignment 1 is left-centre and 7 is right-centre. Money columns are right-aligned,
            ' and the text and reference columns are left-aligned.
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 1)
            .MSHFlexGrid1.set_ColAlignment(4, 1)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignment(11, 7)
            .MSHFlexGrid1.set_ColAlignment(12, 1)
            .MSHFlexGrid1.set_ColAlignment(13, 1)

            ' The totals are Objects that start as Integer zero. Each later addition adds the
            ' two-decimal text from Format, which late binding converts back to a number. The
            ' totals are therefore sums of the already rounded values.
            totamp = 0
            totdis = 0
            totTRadeDis = 0
            totCashdis = 0
            TOTAL_roundoff = 0
            TOTAL_gross = 0
            ' amount is the grid row currently being written. Rows is always kept one ahead of it,
            ' so the target row exists before set_TextMatrix is called.
            amount = 1
            cnt = 0
            item_Srs.Index = "party1"

            ' Rows goes from 2 to 3 and amount from 1 to 2. The section title lands on row 2, and
            ' row 1 stays blank.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            amount = amount + 1
            .MSHFlexGrid1.set_TextMatrix(amount, 2, "Replace In Report")
            .MSHFlexGrid1.Row = amount
            .MSHFlexGrid1.Col = 2
            ' CellBackColor affects only the cell selected by Row and Col. That is why the
            ' selection is moved onto each cell before it is styled.
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            amount = amount + 1

            If sRs.RecordCount > 0 Then
                sRs.MoveFirst()
            End If
            ' The State check stops the loop if the Open above failed and was skipped by On Error
            ' Resume Next. Otherwise EOF would be read from a closed recordset.
            Do While sRs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not sRs.EOF
                .MSHFlexGrid1.set_TextMatrix(amount, 0, LTrim(RTrim(sRs.Fields("creditno").Value)))
                .MSHFlexGrid1.set_TextMatrix(amount, 1, Format(sRs.Fields("creditdate").Value, "dd/MM/yy"))
                pcode = sRs.Fields("pcode").Value
                ' A recordset cannot be opened again while it is open, so the previous party
                ' lookup is closed first.
                If item_Srs.State = ADODB.ObjectStateEnum.adStateOpen Then
                    item_Srs.Close()
                End If
                ' The party is looked up again for each record by its numeric code, with no
                ' caching. A code repeated across many records is queried each time.
                item_Srs.Open("select * from party where party.pcode=" & pcode, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If item_Srs.RecordCount > 0 Then
                    .MSHFlexGrid1.set_TextMatrix(amount, 2, item_Srs.Fields("pname").Value)
                    .MSHFlexGrid1.set_TextMatrix(amount, 3, item_Srs.Fields("address1").Value)
                    .MSHFlexGrid1.set_TextMatrix(amount, 4, item_Srs.Fields("city").Value)
                Else
                    .MSHFlexGrid1.set_TextMatrix(amount, 2, "  ")
                    .MSHFlexGrid1.set_TextMatrix(amount, 3, "  ")
                    .MSHFlexGrid1.set_TextMatrix(amount, 4, "  ")
                End If

                .MSHFlexGrid1.set_TextMatrix(amount, 5, Format(sRs.Fields("amount").Value, "########0.00"))
                ' The text written to the grid and the value added to the total come from the same
                ' Format call. The grid and the total therefore agree to two decimals.
                totamp = totamp + Format(sRs.Fields("amount").Value, "########0.00")

                .MSHFlexGrid1.set_TextMatrix(amount, 6, Format(sRs.Fields("lessdiscount").Value, "########0.00"))
                totdis = totdis + Format(sRs.Fields("lessdiscount").Value, "########0.00")

                .MSHFlexGrid1.set_TextMatrix(amount, 7, Format(sRs.Fields("prodtax").Value, "########0.00"))
                ' Column 7 is headed TAX. The prodtax value is totalled in totTRadeDis.
                totTRadeDis = totTRadeDis + Format(sRs.Fields("prodtax").Value, "########0.00")

                .MSHFlexGrid1.set_TextMatrix(amount, 10, Format(sRs.Fields("roundedoff").Value, "########0.00"))
                TOTAL_roundoff = TOTAL_roundoff + Format(sRs.Fields("roundedoff").Value, "########0.00")

                .MSHFlexGrid1.set_TextMatrix(amount, 11, Format(sRs.Fields("gross").Value, "########0.00"))
                TOTAL_gross = TOTAL_gross + Format(sRs.Fields("gross").Value, "########0.00")

                ' Only replace-in rows fill column 12 (REF. NO.). Columns 8 and 9 stay empty in
                ' this section.
                .MSHFlexGrid1.set_TextMatrix(amount, 12, sRs.Fields("refno").Value)
                .MSHFlexGrid1.set_TextMatrix(amount, 13, sRs.Fields("remarks").Value)

                ' Growing Rows after each record keeps one spare row below the last data row.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                amount = amount + 1

                cnt = cnt + 1

                sRs.MoveNext()
            Loop

            ' As a trace, two records fill rows 3 and 4 and leave amount at 5. This step moves to
            ' 6, so the totals row sits on row 6 after a blank row 5.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            amount = amount + 1
            ' Str puts a leading space before non-negative numbers, which the trims remove. Three
            ' records read "Total-3".
            .MSHFlexGrid1.set_TextMatrix(amount, 2, "Total-" & LTrim(RTrim(Str(cnt))))
            .MSHFlexGrid1.Row = amount
            .MSHFlexGrid1.Col = 2
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True

            .MSHFlexGrid1.set_TextMatrix(amount, 5, Format(totamp, "########0.00"))
            .MSHFlexGrid1.Row = amount
            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True

            .MSHFlexGrid1.set_TextMatrix(amount, 6, Format(totdis, "########0.00"))
            .MSHFlexGrid1.Row = amount
            .MSHFlexGrid1.Col = 6
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True

            .MSHFlexGrid1.set_TextMatrix(amount, 7, Format(totTRadeDis, "########0.00"))
            .MSHFlexGrid1.Row = amount
            .MSHFlexGrid1.Col = 7
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True

            .MSHFlexGrid1.set_TextMatrix(amount, 10, Format(TOTAL_roundoff, "########0.00"))
            .MSHFlexGrid1.Row = amount
            .MSHFlexGrid1.Col = 10
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True

            .MSHFlexGrid1.set_TextMatrix(amount, 11, Format(TOTAL_gross, "########0.00"))
            .MSHFlexGrid1.Row = amount
            .MSHFlexGrid1.Col = 11
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True

            ' Continuing the trace, the totals row is 6, so this gives one blank row 7 and puts
            ' the Replace Out title on row 8.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 2
            amount = amount + 2

            .MSHFlexGrid1.set_TextMatrix(amount, 2, "Replace Out Report")
            .MSHFlexGrid1.Row = amount
            .MSHFlexGrid1.Col = 2
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            amount = amount + 1

            ' The same recordset is reused for the second query, so it must be closed before
            ' reopening.
            If sRs.State = ADODB.ObjectStateEnum.adStateOpen Then
                sRs.Close()
            End If
            sRs.Open("select replaceout.* from replaceout where invdate between " & "#" & Mid(cdt1, 4, 2) & "-" & Mid(cdt1, 1, 2) & "-" & Mid(cdt1, 7, 4) & "# and #" & Mid(cdt2, 4, 2) & "-" & Mid(cdt2, 1, 2) & "-" & Mid(cdt2, 7, 4) & "#  and (pcode in(" & partyCodes & ")) order by invdate,val(invno)", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If sRs.RecordCount > 0 Then
                sRs.MoveFirst()
            End If

            ' Every total is reset here, including cash discount and the frieght total, which only
            ' this section fills.
            totamp = 0
            totdis = 0
            totTRadeDis = 0
            totCashdis = 0
            TOTAL_frieght = 0
            TOTAL_roundoff = 0
            TOTAL_gross = 0
            cnt = 0

            If sRs.RecordCount > 0 Then
                sRs.MoveFirst()
            End If
            ' Same row-per-record loop as the replace-in section. Here invno and invdate replace
            ' creditno and creditdate, and total replaces amount.
            Do While sRs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Not sRs.EOF
                .MSHFlexGrid1.set_TextMatrix(amount, 0, LTrim(RTrim(sRs.Fields("invno").Value)))
                .MSHFlexGrid1.set_TextMatrix(amount, 1, Format(sRs.Fields("invdate").Value, "dd/MM/yy"))
                pcode = sRs.Fields("pcode").Value
                If item_Srs.State = ADODB.ObjectStateEnum.adStateOpen Then
                    item_Srs.Close()
                End If
                item_Srs.Open("select * from party where party.pcode=" & pcode, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If item_Srs.RecordCount > 0 Then
                    .MSHFlexGrid1.set_TextMatrix(amount, 2, item_Srs.Fields("pname").Value)
                    .MSHFlexGrid1.set_TextMatrix(amount, 3, item_Srs.Fields("address1").Value)
                    .MSHFlexGrid1.set_TextMatrix(amount, 4, item_Srs.Fields("city").Value)
                Else
                    .MSHFlexGrid1.set_TextMatrix(amount, 2, "  ")
                    .MSHFlexGrid1.set_TextMatrix(amount, 3, "  ")
                    .MSHFlexGrid1.set_TextMatrix(amount, 4, "  ")
                End If

                .MSHFlexGrid1.set_TextMatrix(amount, 5, Format(sRs.Fields("total").Value, "########0.00"))
                totamp = totamp + Format(sRs.Fields("total").Value, "########0.00")

                .MSHFlexGrid1.set_TextMatrix(amount, 6, Format(sRs.Fields("prodwisediscount").Value, "########0.00"))
                totdis = totdis + Format(sRs.Fields("prodwisediscount").Value, "########0.00")

                .MSHFlexGrid1.set_TextMatrix(amount, 7, Format(sRs.Fields("prodwisetax").Value, "########0.00"))
                totTRadeDis = totTRadeDis + Format(sRs.Fields("prodwisetax").Value, "########0.00")

                ' Only replace-out rows fill column 8 (CASH DIS.) from cashdiscount.
                .MSHFlexGrid1.set_TextMatrix(amount, 8, Format(sRs.Fields("cashdiscount").Value, "########0.00"))
                totCashdis = totCashdis + Format(sRs.Fields("cashdiscount").Value, "########0.00")

                ' The frieght field fills the column headed OTHER ADJ.
                .MSHFlexGrid1.set_TextMatrix(amount, 9, Format(sRs.Fields("frieght").Value, "########0.00"))
                TOTAL_frieght = TOTAL_frieght + Format(sRs.Fields("frieght").Value, "########0.00")

                .MSHFlexGrid1.set_TextMatrix(amount, 10, Format(sRs.Fields("roundedoff").Value, "########0.00"))
                TOTAL_roundoff = TOTAL_roundoff + Format(sRs.Fields("roundedoff").Value, "########0.00")

                .MSHFlexGrid1.set_TextMatrix(amount, 11, Format(sRs.Fields("gross").Value, "########0.00"))
                TOTAL_gross = TOTAL_gross + Format(sRs.Fields("gross").Value, "########0.00")

                ' Replace-out rows leave REF. NO. (column 12) empty and fill only remarks.
                .MSHFlexGrid1.set_TextMatrix(amount, 13, sRs.Fields("remarks").Value)

                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                amount = amount + 1

                cnt = cnt + 1

                sRs.MoveNext()
            Loop
            ' The form is shown before the replace-out totals row is written. Those cells are
            ' filled on the already visible grid.
            .Show()

            ' Three rows are added but amount moves by only two. This leaves one blank row above
            ' the totals and one empty row after them.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 3
            amount = amount + 2

            .MSHFlexGrid1.set_TextMatrix(amount, 2, "Total-" & LTrim(RTrim(Str(cnt))))
            .MSHFlexGrid1.Row = amount
            .MSHFlexGrid1.Col = 2
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True

            .MSHFlexGrid1.set_TextMatrix(amount, 5, Format(totamp, "########0.00"))
            .MSHFlexGrid1.Row = amount
            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True

            .MSHFlexGrid1.set_TextMatrix(amount, 6, Format(totdis, "########0.00"))
            .MSHFlexGrid1.Row = amount
            .MSHFlexGrid1.Col = 6
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True

            .MSHFlexGrid1.set_TextMatrix(amount, 7, Format(totTRadeDis, "########0.00"))
            .MSHFlexGrid1.Row = amount
            .MSHFlexGrid1.Col = 7
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True

            .MSHFlexGrid1.set_TextMatrix(amount, 8, Format(totCashdis, "########0.00"))
            .MSHFlexGrid1.Row = amount
            .MSHFlexGrid1.Col = 8
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True

            .MSHFlexGrid1.set_TextMatrix(amount, 9, Format(TOTAL_frieght, "########0.00"))
            .MSHFlexGrid1.Row = amount
            .MSHFlexGrid1.Col = 9
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True

            .MSHFlexGrid1.set_TextMatrix(amount, 10, Format(TOTAL_roundoff, "########0.00"))
            .MSHFlexGrid1.Row = amount
            .MSHFlexGrid1.Col = 10
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True

            .MSHFlexGrid1.set_TextMatrix(amount, 11, Format(TOTAL_gross, "########0.00"))
            .MSHFlexGrid1.Row = amount
            .MSHFlexGrid1.Col = 11
            .MSHFlexGrid1.CellBackColor = Color.Yellow
            .MSHFlexGrid1.CellFontBold = True

            ' Only the connection is closed explicitly here. The State check avoids an error if
            ' the Open at the start failed.
            If cn.State = ADODB.ObjectStateEnum.adStateOpen Then
                cn.Close()
            End If
        End With
    End Sub
End Class
