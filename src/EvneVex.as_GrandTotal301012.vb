' Appends a highlighted grand-total row to the form's flex grid. It adds a blank spacer row and a
' totals row, then writes each passed-in total into a fixed column. Ratio columns are derived by
' reading back cells already written to that row. Because those reads use offsets from the running
' column index, each cell must be written before any ratio that reads it, and moving a column
' means adjusting the offsets. The row is then coloured and bolded, and one more empty row is
' appended after it.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class EvneVex

    Private Sub as_GrandTotal301012(ByVal myform As Object, ByVal gTotSale As Object, ByVal gTotSaleValue As Object, ByVal amtformat As Object, ByVal gTotSalesColl As Object, ByVal gTotBackColl As Object, ByVal gTotBackCollAmt As Object, ByVal gTotColl As Object, ByVal gTotTaxAmt As Object, ByVal gTotCollLessTax As Object, ByVal gTotExp As Object, ByVal gTotChequeBounce As Object, ByVal gTotBounceAmt As Object, ByVal gTotChequeRecovered As Object, ByVal gTotRecoveredAmt As Object, ByVal gTotReturned As Object, ByVal gTotReturnedAmt As Object, ByVal gTotNetColl As Object, ByVal gRemBill As Object, ByVal gRemAmt As Object, ByVal gTarAmt As Object, ByVal gTotOthColl As Object, ByVal gTotOthAmt As Object)
        ' Any failing statement, such as a Format call on a bad value, is skipped and the next one
        ' runs, so a bad input leaves its cell unwritten rather than stopping the row.
        On Error Resume Next : Dim errlog As New clsPmsErrorLog
        Dim r, i As Object
        Dim perdecimal As Double
        Dim rowcount As Integer
        ' The grid is reached late-bound through the Object parameter, which Option Strict Off
        ' permits.
        With myform.MSHFlexGrid1
            rowcount = 0
            ' Two rows are added. The first stays empty as a separator, and every write below
            ' targets the last row, .Rows - 1.
            .Rows = .Rows + 1
            .Rows = .Rows + 1
            .set_TextMatrix(.Rows - 1, rowcount, "GRAND TOTAL")
            ' Columns 1 and 2 are left blank, and the figures start at column 3.
            rowcount = rowcount + 3
            .set_TextMatrix(.Rows - 1, rowcount, CStr(gTotSale))
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, Format(gTotSaleValue, amtformat))
            rowcount = rowcount + 1
            ' Column 5 is sale value (column 4) divided by sale count (column 3), with 1 used in
            ' place of a zero count. For example, 1000 over 4 sales gives 250, and 1000 over 0
            ' sales gives 1000.
            .set_TextMatrix(.Rows - 1, rowcount, Format(Val(.get_TextMatrix(.Rows - 1, rowcount - 1)) / IIf(Val(.get_TextMatrix(.Rows - 1, rowcount - 2)) = 0, 1, Val(.get_TextMatrix(.Rows - 1, rowcount - 2))), amtformat))
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, Format(gTotSalesColl, amtformat))
            rowcount = rowcount + 1
            ' Column 7 is column 6 as a percentage of column 4, or 0 unless both are positive. For
            ' example, 600 against 1000 gives 60.
            If Val(.get_TextMatrix(.Rows - 1, rowcount - 1)) > 0 And Val(.get_TextMatrix(.Rows - 1, rowcount - 3)) > 0 Then
                .set_TextMatrix(.Rows - 1, rowcount, Format(Val(.get_TextMatrix(.Rows - 1, rowcount - 1)) * 100 / IIf(Val(.get_TextMatrix(.Rows - 1, rowcount - 3)) = 0, 1, Val(.get_TextMatrix(.Rows - 1, rowcount - 3))), amtformat))
            Else
                .set_TextMatrix(.Rows - 1, rowcount, Format(0, amtformat))
            End If
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, CStr(gTotOthColl))
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, Format(gTotOthAmt, amtformat))
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, CStr(gTotBackColl))
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, Format(gTotBackCollAmt, amtformat))
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, Format(gTotColl, amtformat))
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, Format(gTotTaxAmt, amtformat))
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, Format(gTotCollLessTax, amtformat))
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, Format(gTotExp, amtformat))
            rowcount = rowcount + 1
            ' At column 16, offsets 2 and 1 point to columns 14 and 15, so this is the column 15
            ' amount as a percentage of column 14.
            If Val(.get_TextMatrix(.Rows - 1, rowcount - 2)) > 0 And Val(.get_TextMatrix(.Rows - 1, rowcount - 1)) > 0 Then
                .set_TextMatrix(.Rows - 1, rowcount, Format(Val(.get_TextMatrix(.Rows - 1, rowcount - 1)) * 100 / IIf(Val(.get_TextMatrix(.Rows - 1, rowcount - 2)) = 0, 1, Val(.get_TextMatrix(.Rows - 1, rowcount - 2))), amtformat))
            Else
                .set_TextMatrix(.Rows - 1, rowcount, Format(0, amtformat))
            End If
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, CStr(gTotChequeBounce))
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, Format(gTotBounceAmt, amtformat))
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, CStr(gTotChequeRecovered))
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, Format(gTotRecoveredAmt, amtformat))
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, CStr(gTotReturned))
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, Format(gTotReturnedAmt, amtformat))
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, Format(gTotNetColl, amtformat))
            rowcount = rowcount + 1
            ' At column 24, offset 9 reaches back to column 15 and offset 1 to column 23, giving
            ' column 15 as a percentage of column 23. For example, 50 against 500 gives 10. The If
            ' guard stands in for the zero-divisor substitution used above.
            If Val(.get_TextMatrix(.Rows - 1, rowcount - 9)) > 0 And Val(.get_TextMatrix(.Rows - 1, rowcount - 1)) > 0 Then
                perdecimal = 0 : perdecimal = (Val(.get_TextMatrix(.Rows - 1, rowcount - 9)) * 100 / Val(.get_TextMatrix(.Rows - 1, rowcount - 1)))
                .set_TextMatrix(.Rows - 1, rowcount, Format(perdecimal, amtformat))
            Else
                .set_TextMatrix(.Rows - 1, rowcount, Format(0, amtformat))
            End If
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, CStr(gRemBill))
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, Format(gRemAmt, amtformat))
            rowcount = rowcount + 1
            .set_TextMatrix(.Rows - 1, rowcount, Format(gTarAmt, amtformat))
            rowcount = rowcount + 1
            ' At column 28, offset 5 is column 23 and offset 1 is column 27, giving column 23 as a
            ' percentage of column 27.
            If Val(.get_TextMatrix(.Rows - 1, rowcount - 5)) > 0 And Val(.get_TextMatrix(.Rows - 1, rowcount - 1)) > 0 Then
                perdecimal = 0 : perdecimal = (Val(.get_TextMatrix(.Rows - 1, rowcount - 5)) * 100 / Val(.get_TextMatrix(.Rows - 1, rowcount - 1)))
                .set_TextMatrix(.Rows - 1, rowcount, Format(perdecimal, amtformat))
            Else
                .set_TextMatrix(.Rows - 1, rowcount, Format(0, amtformat))
            End If
            ' Setting Row and then Col for each column makes CellBackColor and CellFontBold apply
            ' one cell at a time, across every column including the blank ones.
            .Row = .Rows - 1
            For r = 0 To .get_Cols() - 1
                .Col = r
                .CellBackColor = Color.Yellow
                .CellFontBold = True
            Next
            ' A trailing empty row follows the totals.
            .Rows = .Rows + 1
        End With
    End Sub

End Class
