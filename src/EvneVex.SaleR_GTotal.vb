' Writes a yellow grand-total block onto a form's flex grid for a sales report, from totals the
' caller has already gathered. Option Strict Off allows the late-bound calls on the Object
' parameters. The grid is reached through myform, and each record of the mytemp2 recordset gets
' its own group of columns, filled from arrays indexed by the record's 1-based position. Columns
' after pp come from a running offset j, so the order of the writes sets the layout.
Option Strict Off
Option Explicit On
Partial Public Class EvneVex

    Public Sub SaleR_GTotal(ByVal myform As Object, ByVal I As Object, ByVal recct As Object, ByVal psel As Object, ByVal recctot As Object, ByVal totnet1 As Object, ByVal totNet As Object, ByVal totDISCOUNT As Object, ByVal t_tidis1 As Object, ByVal t_tidis2 As Object, ByVal totnetdis As Object, ByVal t_totfreeval As Object, ByVal t_totfreeonamt As Object, ByVal t_totfreetax As Object, ByVal t_totfreeval1 As Object, ByVal t_totAMTVALUE As Object, ByVal Totsalevaluetotalbefore As Object, ByVal Totsalevaluetotalbefore_tax As Object, ByVal totsalevaluetotal As Object, ByVal Totsalevaluetotal_tax As Object, ByVal TotOnAmountTotal As Object, ByVal Tottotaltax As Object, ByVal T_TotOnAmountTotal As Object, ByVal Tcashdis As Object, ByVal totfrg As Object, ByVal Troundoff As Object, ByVal totgross As Object, ByVal On5 As Object, ByVal On6 As Object, ByVal TTonTax As Object, ByVal G_QTY As Object, ByVal TG_QTY As Object, ByVal G_CDF As Object, ByVal TG_CDF As Object, ByVal P_AcName As Object, ByVal S_AcName As Object, ByVal T_AcName As Object, ByVal mytemp2 As Object, ByVal mrec As Object, ByVal pp As Object, ByVal GCASH As Object, ByVal GCREDIT As Object, ByVal sw_FreeGoods As Object, ByVal S_FrOnAmt As Object, ByVal S_FrTax As Object, ByVal S_OnFr_TaxFr_TOT As Object)
        ' Any failing statement is skipped and the next one runs, so a bad value or missing array
        ' entry leaves a cell blank instead of stopping the block.
        On Error Resume Next
        Dim myerr As New clsPmsErrorLog

        ' Adds the current count into the running record total before the count is cleared; the
        ' "G.TOTAL-" label shows the combined figure.
        recctot = recctot + recct
        recct = 0

        ' The whole block is drawn only when psel is above 1; otherwise only the counter update
        ' above happens.
        If psel > 1 Then

            ' Three extra rows make room for the label row, the "Value+Tax :" row below it and a
            ' spare row.
            myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 3

            I = I + 1
            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 1

            ' CellBackColor and cellfontbold act on the current cell, so row and col are set just
            ' before each highlight.
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.cellfontbold = True
            myform.MSHFlexGrid1.set_TextMatrix(I, 1, "G.TOTAL-" & LTrim(RTrim(Str(recctot))))


            myform.MSHFlexGrid1.set_TextMatrix(I + 1, 1, "Value+Tax :")
            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 9
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(I, 9, Format(totnet1, "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 10, Format(totNet, "########0.00"))


            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = 12
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

            ' Val turns non-numeric text into 0, so these columns show 0.00 rather than failing.
            ' The format gives two decimals and at least one integer digit.
            myform.MSHFlexGrid1.set_TextMatrix(I, 11, Format(Val(totDISCOUNT), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 12, Format(Val(t_tidis1), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 13, Format(Val(t_tidis2), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 14, Format(Val(totnetdis), "########0.00"))

            myform.MSHFlexGrid1.set_TextMatrix(I, 15, Format(Val(t_totfreeval), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 16, Format(Val(t_totfreeonamt), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 17, Format(Val(t_totfreetax), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 18, Format(Val(t_totAMTVALUE), "########0.00"))
            myform.MSHFlexGrid1.set_TextMatrix(I, 19, Format(Val(t_totfreeval1), "########0.00"))



            ' MoveFirst runs only when records exist; with none, EOF is already true and no
            ' per-record columns are written.
            If mytemp2.RecordCount > 0 Then mytemp2.MoveFirst()

            Dim j As Integer

            Dim k As Integer
            j = 1
            k = 1
            ' k follows the record's position from 1, so the arrays must be filled in the same
            ' record order. For example, with pp = 20, two records and free goods on, the groups
            ' take columns 21–28 and 29–36, and j ends at 17. Without free goods they take 21–25
            ' and 26–30, and j ends at 11.
            While (mytemp2.EOF = False)
                myform.MSHFlexGrid1.row = I
                myform.MSHFlexGrid1.col = pp + j
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                If sw_FreeGoods = True Then
                    myform.MSHFlexGrid1.set_TextMatrix(I, pp + j, Format(Val(Totsalevaluetotalbefore(k)), "########0.00"))
                    ' Tax values go on the row below, under the matching before and after value
                    ' columns.
                    myform.MSHFlexGrid1.set_TextMatrix(I + 1, pp + j, Format(Totsalevaluetotalbefore_tax(k), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, pp + j + 1, Format(Val(totsalevaluetotal(k)), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I + 1, pp + j + 1, Format(Totsalevaluetotal_tax(k), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, pp + j + 2, Format(Val(TotOnAmountTotal(k)), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, pp + j + 3, Format(Val(S_FrOnAmt(k)), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, pp + j + 4, Format(Tottotaltax(k), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, pp + j + 5, Format(Val(S_FrTax(k)), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, pp + j + 6, Format(T_TotOnAmountTotal(k), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, pp + j + 7, Format(Val(S_OnFr_TaxFr_TOT(k)), "########0.00"))

                    j = j + 8
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(I, pp + j, Format(Totsalevaluetotalbefore(k), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I + 1, pp + j, Format(Totsalevaluetotalbefore_tax(k), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, pp + j + 1, Format(totsalevaluetotal(k), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I + 1, pp + j + 1, Format(Totsalevaluetotal_tax(k), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, pp + j + 2, Format(TotOnAmountTotal(k), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, pp + j + 3, Format(Tottotaltax(k), "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(I, pp + j + 4, Format(T_TotOnAmountTotal(k), "########0.00"))
                    j = j + 5
                End If
                mytemp2.MoveNext()
                k = k + 1
            End While
            ' The cash discount takes the first column after the last record group; column 37 or
            ' 31 in the example above.
            myform.MSHFlexGrid1.set_TextMatrix(I, j + pp, Format(Tcashdis, "########0.00"))
            j = j + 1

            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = pp + j
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(I, j + pp, Format(totfrg, "########0.00"))
            j = j + 1

            ' Account columns appear only when mrec is positive. The loop uses P_AcName's bounds,
            ' so S_AcName and T_AcName must cover the same first-dimension range.
            If mrec > 0 Then
                Dim iculm As Object
                For iculm = LBound(P_AcName, 1) To UBound(P_AcName, 1)

                    myform.MSHFlexGrid1.set_TextMatrix(I, j + pp, Format(Val(S_AcName(iculm, 1)) + Val(T_AcName(iculm, 1)), "########0.00"))
                    j = j + 1
                Next
            End If
            myform.MSHFlexGrid1.set_TextMatrix(I, j + pp, Format(Troundoff, "########0.00"))
            j = j + 1

            myform.MSHFlexGrid1.row = I
            myform.MSHFlexGrid1.col = pp + j
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(I, j + pp, Format(totgross, "########0.00"))
            ' Adding 2 leaves one column after the gross total unwritten.
            j = j + 2
            myform.MSHFlexGrid1.set_TextMatrix(I, j + pp, Format(On5, "########0.00"))
            j = j + 1
            myform.MSHFlexGrid1.set_TextMatrix(I, j + pp, Format(On6, "########0.00"))
            j = j + 1
            myform.MSHFlexGrid1.set_TextMatrix(I, j + pp, Format(TTonTax, "########0.00"))
            j = j + 1
            ' The quantity sum is written without number formatting.
            myform.MSHFlexGrid1.set_TextMatrix(I, j + pp, G_QTY + TG_QTY)

            ' Adding 3 skips two columns before the CDF total.
            j = j + 3
            myform.MSHFlexGrid1.set_TextMatrix(I, j + pp, Format(G_CDF + TG_CDF, "########0.00"))

            j = j + 1
            ' Cash and credit totals fill the last two columns of the row.
            myform.MSHFlexGrid1.set_TextMatrix(I, j + pp, Format(GCASH, "########0.00"))
            j = j + 1
            myform.MSHFlexGrid1.set_TextMatrix(I, j + pp, Format(GCREDIT, "########0.00"))


        End If
    End Sub


End Class
