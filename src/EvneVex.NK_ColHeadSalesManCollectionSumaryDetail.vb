' Sets up the header row of a grid on a passed-in form for a salesman collection report, in either
' a summary layout or an invoice-level detail layout chosen by P_RT. It sets the row and column
' counts, then writes each header caption, width and alignment into row 0, and loads no data rows.
' A caller would run it before putting rows into MSHFlexGrid1. The form is passed as Object and
' bound late, which Option Strict Off permits, so the grid is found by its control name when the
' code runs.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class EvneVex

    ''' <summary>
    ''' P_RT equal to 1 gives the 12-column summary, and any other value, including 0 or negative
    ''' numbers, gives the 14-column detail layout.
    ''' </summary>
    Sub NK_ColHeadSalesManCollectionSumaryDetail(ByVal myform As Object, ByVal P_RT As Integer)
        ' If myform has no MSHFlexGrid1, or a property set fails, that statement is skipped and
        ' the next one still runs, so the grid can end up only partly set up and no error reaches
        ' the caller.
        On Error Resume Next
        Dim ObjError As New clsPmsErrorLog
        Dim TmpInv As Integer
        With myform
            ' Summary layout with one line per salesman, split into current, previous and combined
            ' collection figures.
            If P_RT = 1 Then

                ' Setting Rows to 2 keeps header row 0 and a single row 1, and drops any further
                ' rows left over from an earlier fill.
                .MSHFlexGrid1.Rows = 2
                .MSHFlexGrid1.Cols = 12

                If Val(TmpInv) > 0 Then
                    .MSHFlexGrid1.TextMatrix(0, 0) = "COLLECTED-BY NAME"
                Else
                    .MSHFlexGrid1.TextMatrix(0, 0) = "SALESMAN NAME"
                End If
                ' Widths are in twips, so 2500 is about 1.7 inches. Alignment 1 is the grid's
                ' left-center value and 7 is its right-center value.
                .MSHFlexGrid1.ColWidth(0) = 2500
                .MSHFlexGrid1.ColAlignment(0) = 1
                .MSHFlexGrid1.ColAlignmentFixed(0) = 1

                ' Columns 1 to 3, 4 to 6 and 7 to 9 each follow the same pattern of amount, cash
                ' part and cheque/DD part, for the current period, the previous period and the
                ' total in turn.
                .MSHFlexGrid1.TextMatrix(0, 1) = "CURRENT"
                .MSHFlexGrid1.ColWidth(1) = 1500
                ' The right-center alignment (7) is used for numeric money columns so the digits
                ' line up. ColAlignmentFixed applies the same alignment to the header cell.
                .MSHFlexGrid1.ColAlignment(1) = 7
                .MSHFlexGrid1.ColAlignmentFixed(1) = 7

                .MSHFlexGrid1.TextMatrix(0, 2) = "CURR CASH"
                .MSHFlexGrid1.ColWidth(2) = 1500
                .MSHFlexGrid1.ColAlignment(2) = 7
                .MSHFlexGrid1.ColAlignmentFixed(2) = 7

                .MSHFlexGrid1.TextMatrix(0, 3) = "CURR CH/DD"
                .MSHFlexGrid1.ColWidth(3) = 1500
                .MSHFlexGrid1.ColAlignment(3) = 7
                .MSHFlexGrid1.ColAlignmentFixed(3) = 7

                .MSHFlexGrid1.TextMatrix(0, 4) = "PREVIOUS"
                .MSHFlexGrid1.ColWidth(4) = 1500
                .MSHFlexGrid1.ColAlignment(4) = 7
                .MSHFlexGrid1.ColAlignmentFixed(4) = 7

                .MSHFlexGrid1.TextMatrix(0, 5) = "PREV CASH"
                .MSHFlexGrid1.ColWidth(5) = 1500
                .MSHFlexGrid1.ColAlignment(5) = 7
                .MSHFlexGrid1.ColAlignmentFixed(5) = 7

                .MSHFlexGrid1.TextMatrix(0, 6) = "PREV CH/DD"
                .MSHFlexGrid1.ColWidth(6) = 1500
                .MSHFlexGrid1.ColAlignment(6) = 7
                .MSHFlexGrid1.ColAlignmentFixed(6) = 7

                .MSHFlexGrid1.TextMatrix(0, 7) = "TOTAL"
                .MSHFlexGrid1.ColWidth(7) = 1500
                .MSHFlexGrid1.ColAlignment(7) = 7
                .MSHFlexGrid1.ColAlignmentFixed(7) = 7

                .MSHFlexGrid1.TextMatrix(0, 8) = "CASH"
                .MSHFlexGrid1.ColWidth(8) = 1500
                .MSHFlexGrid1.ColAlignment(8) = 7
                .MSHFlexGrid1.ColAlignmentFixed(8) = 7

                .MSHFlexGrid1.TextMatrix(0, 9) = "CH/DD"
                .MSHFlexGrid1.ColWidth(9) = 1500
                .MSHFlexGrid1.ColAlignment(9) = 7
                .MSHFlexGrid1.ColAlignmentFixed(9) = 7

                .MSHFlexGrid1.TextMatrix(0, 10) = "NO OF PARTY"
                .MSHFlexGrid1.ColWidth(10) = 1500
                .MSHFlexGrid1.ColAlignment(10) = 7
                .MSHFlexGrid1.ColAlignmentFixed(10) = 7
                ' NO OF BILLS is the last summary column (index 11, which fits Cols = 12). Unlike
                ' the other count column, it is left-aligned.
                .MSHFlexGrid1.TextMatrix(0, 11) = "NO OF BILLS"
                .MSHFlexGrid1.ColWidth(11) = 1500
                .MSHFlexGrid1.ColAlignment(11) = 1
                .MSHFlexGrid1.ColAlignmentFixed(11) = 1
            Else
                ' Detail layout with one row per invoice. Cols is set to 14 so that indexes 0 to
                ' 13 below all exist. Writing to an index past Cols would fail, and that failure
                ' would be silently skipped.
                .MSHFlexGrid1.Rows = 2
                .MSHFlexGrid1.Cols = 14
                If Val(TmpInv) > 0 Then
                    .MSHFlexGrid1.TextMatrix(0, 0) = "COLLECTED-BY / HQtr / INVNO"
                Else
                    .MSHFlexGrid1.TextMatrix(0, 0) = "SALESMAN / HQtr / INVNO"
                End If

                ' Text columns such as the combined salesman/HQtr/invoice label and the party name
                ' get the widest width, 3000 twips.
                .MSHFlexGrid1.ColWidth(0) = 3000
                .MSHFlexGrid1.ColAlignment(0) = 1
                .MSHFlexGrid1.ColAlignmentFixed(0) = 1

                .MSHFlexGrid1.TextMatrix(0, 1) = "INV DATE"
                .MSHFlexGrid1.ColWidth(1) = 1200
                .MSHFlexGrid1.ColAlignment(1) = 1
                .MSHFlexGrid1.ColAlignmentFixed(1) = 1

                .MSHFlexGrid1.TextMatrix(0, 2) = "PARTY NAME"
                .MSHFlexGrid1.ColWidth(2) = 3000
                .MSHFlexGrid1.ColAlignment(2) = 1
                .MSHFlexGrid1.ColAlignmentFixed(2) = 1

                .MSHFlexGrid1.TextMatrix(0, 3) = "CITY"
                .MSHFlexGrid1.ColWidth(3) = 1500
                .MSHFlexGrid1.ColAlignment(3) = 1
                .MSHFlexGrid1.ColAlignmentFixed(3) = 1

                ' Columns 4 to 8 hold money amounts and are right-aligned. Column 4 is the invoice
                ' amount, columns 5 to 7 are the total, cash and cheque/DD collection, and column
                ' 8 is the due amount.
                .MSHFlexGrid1.TextMatrix(0, 4) = "INV AMT"
                .MSHFlexGrid1.ColWidth(4) = 1500
                .MSHFlexGrid1.ColAlignment(4) = 7
                .MSHFlexGrid1.ColAlignmentFixed(4) = 7

                .MSHFlexGrid1.TextMatrix(0, 5) = "TOTAL COLL"
                .MSHFlexGrid1.ColWidth(5) = 1500
                .MSHFlexGrid1.ColAlignment(5) = 7
                .MSHFlexGrid1.ColAlignmentFixed(5) = 7

                .MSHFlexGrid1.TextMatrix(0, 6) = "CASH COLL"
                .MSHFlexGrid1.ColWidth(6) = 1500
                .MSHFlexGrid1.ColAlignment(6) = 7
                .MSHFlexGrid1.ColAlignmentFixed(6) = 7

                .MSHFlexGrid1.TextMatrix(0, 7) = "CH/DD COLL"
                .MSHFlexGrid1.ColWidth(7) = 1500
                .MSHFlexGrid1.ColAlignment(7) = 7
                .MSHFlexGrid1.ColAlignmentFixed(7) = 7

                .MSHFlexGrid1.TextMatrix(0, 8) = "DUE AMT"
                .MSHFlexGrid1.ColWidth(8) = 1500
                .MSHFlexGrid1.ColAlignment(8) = 7
                .MSHFlexGrid1.ColAlignmentFixed(8) = 7

                ' The cheque/DD number and the MR number and date are reference values rather than
                ' amounts, so they are left-aligned like the text columns.
                .MSHFlexGrid1.TextMatrix(0, 9) = "CH/DD NO"
                .MSHFlexGrid1.ColWidth(9) = 1200
                .MSHFlexGrid1.ColAlignment(9) = 1
                .MSHFlexGrid1.ColAlignmentFixed(9) = 1

                .MSHFlexGrid1.TextMatrix(0, 10) = "MR NO"
                .MSHFlexGrid1.ColWidth(10) = 1200
                .MSHFlexGrid1.ColAlignment(10) = 1
                .MSHFlexGrid1.ColAlignmentFixed(10) = 1

                .MSHFlexGrid1.TextMatrix(0, 11) = "MR. DATE"
                .MSHFlexGrid1.ColWidth(11) = 1100
                .MSHFlexGrid1.ColAlignment(11) = 1
                .MSHFlexGrid1.ColAlignmentFixed(11) = 1

                If Val(TmpInv) > 0 Then
                    .MSHFlexGrid1.TextMatrix(0, 12) = "SALESMAN"
                Else
                    .MSHFlexGrid1.TextMatrix(0, 12) = "COLLECTED BY"
                End If
                ' Column 12 takes the same 2500 width as the summary name column, since it holds a
                ' person's name.
                .MSHFlexGrid1.ColWidth(12) = 2500
                .MSHFlexGrid1.ColAlignment(12) = 1
                .MSHFlexGrid1.ColAlignmentFixed(12) = 1

                ' BCALL NO is the last detail column (index 13, which fits Cols = 14).
                .MSHFlexGrid1.TextMatrix(0, 13) = "BCALL NO"
                .MSHFlexGrid1.ColWidth(13) = 1500
                .MSHFlexGrid1.ColAlignment(13) = 1
                .MSHFlexGrid1.ColAlignmentFixed(13) = 1
            End If
        End With
    End Sub

End Class
