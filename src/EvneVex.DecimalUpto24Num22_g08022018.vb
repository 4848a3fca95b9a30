' Formats a number to the decimal places set in the decimalupto field of the parameter table. It
' opens a connection, reads that field from the first row, and picks a format with three to six
' places, or two otherwise.
Partial Public Class EvneVex

    Function DecimalUpto24Num22_g08022018(constring, target) 'decimal 22
        ' Failures in the open, the query or the field read are skipped silently, and Val turns
        ' non-numeric input into 0, so "abc" returns "0.00".
        On Error Resume Next
        Dim connection As New ADODB.Connection
        connection.Open(constring)
        Dim rs As New ADODB.Recordset
        rs.Open("SELECT * FROM parameter", connection, ADODB.CursorTypeEnum.adOpenStatic)
        ' A failed read leaves decimalupto empty, so the value falls to two places below.
        Dim decimalupto = rs.Fields("decimalupto").Value
        ' With decimalupto 4, target "12.5" gives "12.5000".
        If decimalupto = 4 Then
            If connection.State = 1 Then connection.Close()
            DecimalUpto24Num22_g08022018 = Format(Val(target), "########0.0000")
        ElseIf decimalupto = 3 Then
            If connection.State = 1 Then connection.Close()
            DecimalUpto24Num22_g08022018 = Format(Val(target), "########0.000")
        ElseIf decimalupto = 5 Then
            If connection.State = 1 Then connection.Close()
            DecimalUpto24Num22_g08022018 = Format(Val(target), "########0.00000")
        ElseIf decimalupto = 6 Then
            If connection.State = 1 Then connection.Close()
            DecimalUpto24Num22_g08022018 = Format(Val(target), "########0.000000")
        Else
            ' Any other value, such as 0, 1 or 7, gives two places.
            If connection.State = 1 Then connection.Close()
            DecimalUpto24Num22_g08022018 = Format(Val(target), "########0.00")
        End If

    End Function

End Class
