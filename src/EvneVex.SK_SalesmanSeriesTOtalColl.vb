' Appends one bold, yellow total row for a series to a grid, built from a comma-separated list of
' six amounts, a message and a count. The row is added only when the count exceeds one, and
' columns 7 to 9 hold sums of pairs of the amounts already written.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.SqlClient

Partial Public Class EvneVex

	Public Function SK_SalesmanSeriesTOtalColl(ByVal P_Tgt As Object, ByVal P_VALUE As Object, ByVal P_Series As Object) As Object
		' Any failing statement is skipped and the next one runs, so bad input leaves values at
		' their defaults instead of raising.
		On Error Resume Next

		Dim i, j, A As Object
        Dim O_Err As New clsPmsErrorLog
		Dim ROW_COUNTER As Integer
		Dim FLD_SPLT() As Object

		Dim VAL_CASH As Double
		Dim VAL_CRCD As Double
		Dim VAL_CHQ As Double
		Dim VAL_CHQRET As Double
		Dim VAL_CRNOTE As Double
		Dim VAL_DBNOTE As Double

		Dim VAR_ERR As String
		Dim bankcount As Integer

		' Blank or whitespace-only input writes nothing.
		If LTrim(RTrim(P_VALUE)) = "" Then
			Exit Function
		End If

		' Fields in order are debit note, credit note, cheque return, cheque, credit card, cash,
		' message and count; with fewer than eight fields, bankcount stays 0 and no row is added.
		FLD_SPLT = Split(P_VALUE, ",")

		VAL_DBNOTE = FLD_SPLT(0)
		VAL_CRNOTE = FLD_SPLT(1)

		VAL_CHQRET = FLD_SPLT(2)
		VAL_CHQ = FLD_SPLT(3)

		VAL_CRCD = FLD_SPLT(4)
		VAL_CASH = FLD_SPLT(5)
		VAR_ERR = FLD_SPLT(6)
		bankcount = FLD_SPLT(7)

		If Val(bankcount) > 1 Then

		' The current row count is the index the new last row will have.
		ROW_COUNTER = P_Tgt.rows

		P_Tgt.rows = ROW_COUNTER + 1

		' Each cell is selected in turn because colour and bold apply only to the selected cell.
		For j = 0 To 10

			P_Tgt.row = ROW_COUNTER
			P_Tgt.col = j

			P_Tgt.cellbackcolor = Color.Yellow

		Next

		P_Tgt.set_TextMatrix(ROW_COUNTER, 0, "TOTAL (" & P_Series & ")")

		P_Tgt.Row = ROW_COUNTER
		P_Tgt.Col = 0
		P_Tgt.CellFontBold = True


		P_Tgt.set_TextMatrix(ROW_COUNTER, 1, Format(Val(VAL_DBNOTE), "########0.00"))

		P_Tgt.Row = ROW_COUNTER
		P_Tgt.Col = 1
		P_Tgt.CellFontBold = True

		P_Tgt.set_TextMatrix(ROW_COUNTER, 2, Format(Val(VAL_CRNOTE), "########0.00"))

		P_Tgt.Row = ROW_COUNTER
		P_Tgt.Col = 2
		P_Tgt.CellFontBold = True

		P_Tgt.set_TextMatrix(ROW_COUNTER, 3, Format(Val(VAL_CHQRET), "########0.00"))

		P_Tgt.Row = ROW_COUNTER
		P_Tgt.Col = 3
		P_Tgt.CellFontBold = True

		P_Tgt.set_TextMatrix(ROW_COUNTER, 4, Format(Val(VAL_CHQ), "########0.00"))

		P_Tgt.Row = ROW_COUNTER
		P_Tgt.Col = 4
		P_Tgt.CellFontBold = True

		P_Tgt.set_TextMatrix(ROW_COUNTER, 5, Format(Val(VAL_CRCD), "########0.00"))

		P_Tgt.Row = ROW_COUNTER
		P_Tgt.Col = 5
		P_Tgt.CellFontBold = True

		P_Tgt.set_TextMatrix(ROW_COUNTER, 6, Format(Val(VAL_CASH), "########0.00"))

		P_Tgt.Row = ROW_COUNTER
		P_Tgt.Col = 6
		P_Tgt.CellFontBold = True

		' Sums read back the formatted cells, so debit note 1.5 and cheque 10 give 1.50 + 10.00 =
		' 11.50.
		P_Tgt.set_TextMatrix(ROW_COUNTER, 7, Val(P_Tgt.get_TextMatrix(ROW_COUNTER, 1)) + Val(P_Tgt.get_TextMatrix(ROW_COUNTER, 4)))

		P_Tgt.set_TextMatrix(ROW_COUNTER, 7, Format(Val(P_Tgt.get_TextMatrix(ROW_COUNTER, 7)), "########0.00"))

		P_Tgt.Row = ROW_COUNTER
		P_Tgt.Col = 7
		P_Tgt.CellFontBold = True

		' Credit note plus credit card.
		P_Tgt.set_TextMatrix(ROW_COUNTER, 8, Val(P_Tgt.get_TextMatrix(ROW_COUNTER, 2)) + Val(P_Tgt.TextMatrix(ROW_COUNTER, 5)))

		P_Tgt.set_TextMatrix(ROW_COUNTER, 8, Format(Val(P_Tgt.get_TextMatrix(ROW_COUNTER, 8)), "########0.00"))

		P_Tgt.Row = ROW_COUNTER
		P_Tgt.Col = 8
		P_Tgt.CellFontBold = True

		' Cheque return plus cash.
		P_Tgt.set_TextMatrix(ROW_COUNTER, 9, Val(P_Tgt.get_TextMatrix(ROW_COUNTER, 3)) + Val(P_Tgt.get_TextMatrix(ROW_COUNTER, 6)))

		P_Tgt.set_TextMatrix(ROW_COUNTER, 9, Format(Val(P_Tgt.get_TextMatrix(ROW_COUNTER, 9)), "########0.00"))

		P_Tgt.Row = ROW_COUNTER
		P_Tgt.Col = 9
		P_Tgt.CellFontBold = True

		' The message is written without number formatting.
		P_Tgt.set_TextMatrix(ROW_COUNTER, 10, VAR_ERR)

		P_Tgt.Row = ROW_COUNTER
		P_Tgt.Col = 10
		P_Tgt.CellFontBold = True

		End If
	End Function

End Class
