' Lays out the header of the MSHFlexGrid1 control on whatever form is passed in. It empties the
' grid, sizes it to 29 columns with one caption row and one blank data row, then writes each
' column's caption, width and alignment in turn using a running column index. Every call is
' late-bound through Object and any run-time error is suppressed, so a form without such a grid
' leaves the caller with no error raised.
Imports System.Data.SqlClient
Partial Public Class EvneVex
    ''' <summary>
    ''' myform is taken as Object, so MSHFlexGrid1 and its set_ accessors are resolved only at run
    ''' time and no compile-time check confirms the member exists.
    ''' </summary>
    Private Sub as_CreateMHSFlexGridStructure281012(ByVal myform As Object)
        ' With this in force, a failing call is skipped and the next line runs, so a bad grid
        ' reference makes every following call fail quietly instead of stopping the method.
        On Error Resume Next
        Dim ld_Errs As New clsPmsErrorLog()
        Dim lo_Form As Object

        Dim ln_ColCount As Integer

        lo_Form = myform.MSHFlexGrid1

        ' Dropping columns and rows to zero first discards any earlier layout and contents before
        ' the new size is applied.
        lo_Form.set_Cols(0)
        lo_Form.Rows = 0
        ' Two rows give row 0 for captions and row 1 as an empty data row, which also leaves room
        ' for FixedRows = 1 below, since fixed rows must be fewer than total rows.
        lo_Form.Rows = 2
        lo_Form.set_Cols(29)

        ' The running index decides each caption's column; adding a caption anywhere shifts every
        ' later column by one and requires raising the count passed to set_Cols.
        ln_ColCount = 0

        lo_Form.set_TextMatrix(0, ln_ColCount, "SALESMAN")
        lo_Form.set_ColWidth(ln_ColCount, 3000)
        ' Alignment 1 is the grid's left-center setting, used for the text columns SALESMAN, MONTH
        ' and HEADQTR.
        lo_Form.set_ColAlignment(ln_ColCount, 1)

        ln_ColCount = ln_ColCount + 1
        lo_Form.set_TextMatrix(0, ln_ColCount, "MONTH")
        lo_Form.set_ColWidth(ln_ColCount, 1500)
        lo_Form.set_ColAlignment(ln_ColCount, 1)

        ln_ColCount = ln_ColCount + 1
        lo_Form.set_TextMatrix(0, ln_ColCount, "HEADQTR")
        lo_Form.set_ColWidth(ln_ColCount, 2000)
        lo_Form.set_ColAlignment(ln_ColCount, 1)

        ln_ColCount = ln_ColCount + 1
        lo_Form.set_TextMatrix(0, ln_ColCount, "NOS")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        ' Alignment 7 is right-center, applied to this and every later column so figures line up
        ' on the right.
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "SV")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "ASV")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1
        lo_Form.set_TextMatrix(0, ln_ColCount, "SC")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        ' Percentage columns get width 1000 twips instead of the 1300 used for the other numeric
        ' columns.
        lo_Form.set_TextMatrix(0, ln_ColCount, "SC/SV%")
        lo_Form.set_ColWidth(ln_ColCount, 1000)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "TOT OTH")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "OTHER COLL")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "NOBC")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "BCA")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "TC")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "TAX")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "NC")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "TE")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "NC/TE%")
        lo_Form.set_ColWidth(ln_ColCount, 1000)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "NOCB")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "CBA")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "NOCR")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "CRA")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "NOSR")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "SRA")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "NCR")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "NCR/TE%")
        lo_Form.set_ColWidth(ln_ColCount, 1000)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "DB")
        lo_Form.set_ColWidth(ln_ColCount, 1000)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "DA")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        lo_Form.set_TextMatrix(0, ln_ColCount, "T")
        lo_Form.set_ColWidth(ln_ColCount, 1300)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ln_ColCount = ln_ColCount + 1

        ' This is index 28, the twenty-ninth column, which matches set_Cols(29); one more caption
        ' without raising that count would fall outside the grid and be skipped silently.
        lo_Form.set_TextMatrix(0, ln_ColCount, "TA%")
        lo_Form.set_ColWidth(ln_ColCount, 1000)
        lo_Form.set_ColAlignment(ln_ColCount, 7)

        ' Freezing row 0 keeps the captions visible while the data rows scroll.
        lo_Form.FixedRows = 1
        ' Freezing column 0 keeps the SALESMAN column in view during horizontal scrolling across
        ' the 28 columns to its right.
        lo_Form.FixedCols = 1

        ' Only the local reference is released; the grid on the form keeps the layout just built.
        lo_Form = Nothing

    End Sub

End Class
