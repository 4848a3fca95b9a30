Partial Public Class EvneVex
    Public Function MR_findval(ByVal ustr As Int32, ByVal arr() As Int32) As Boolean
        Dim hlp As New ValueMatch
        hlp.Value = ustr
        ' Array.FindIndex returns the index of the first matching element, or -1 when none matches.
        Dim outidx As Int32 = Array.FindIndex(arr, AddressOf hlp.Matches)
        If outidx >= 0 Then
            Return True
        Else
            Return False
        End If

    End Function
End Class
