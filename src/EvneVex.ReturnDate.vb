' Works out the first and last date of the month containing mth and hands both back through the
' ByRef startmth and endmth arguments.
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic

Partial Public Class EvneVex
    'this function returns the start and end date of the given month
    Public Function ReturnDate(ByRef mth As Date, Optional ByRef startmth As Date = Nothing, Optional ByRef endmth As Date = Nothing)
        ' A failing step is skipped, so startmth or endmth keeps its previous value.
        On Error Resume Next

        Dim Er As New clsPmsErrorLog
        Dim noday As Integer
        Dim yr, dMth
        dMth = VB.Month(Format(mth, "dd/MM/yyyy"))
        yr = VB.Year(Format(mth, "dd/MM/yyyy"))
        Select Case dMth
            Case 1
                noday = 31
            Case 2
                ' This is the Gregorian leap rule: 2024 and 2000 give 29, while 1900 gives 28.
                If (yr Mod 100) <> 0 And (yr Mod 4) = 0 Or (yr Mod 400) = 0 Then
                    noday = 29

                Else
                    noday = 28
                End If
            Case 3
                noday = 31
            Case 4
                noday = 30
            Case 5
                noday = 31
            Case 6
                noday = 30
            Case 7
                noday = 31
            Case 8
                noday = 31
            Case 9
                noday = 30
            Case 10
                noday = 31
            Case 11
                noday = 30
            Case 12
                noday = 31

        End Select
        ' Str pads positive numbers with a leading space, which the trims remove; March 2024
        ' becomes "01/3/2024".
        startmth = Format(CDate("01" & "/" & LTrim(RTrim(Str(dMth))) & "/" & LTrim(RTrim(Str(yr)))), "dd/MM/yyyy")

        ' Uses the day count chosen above, so March 2024 gives "31/3/2024".
        endmth = Format(CDate(LTrim(RTrim(Str(noday))) & "/" & LTrim(RTrim(Str(dMth))) & "/" & LTrim(RTrim(Str(yr)))), "dd/MM/yyyy")

    End Function
End Class
