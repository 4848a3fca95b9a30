Partial Public Class EvneVex
    Public Function MR_findval(ByVal ustr As Int32, ByVal arr() As Int32) As Boolean
        Dim hlp As New h
        hlp.be = ustr
        ' Array.Find returns the first matching element, or 0 when none matches.
        Dim outidx As Int32 = Array.Find(arr, AddressOf hlp.bf)
        If outidx = hlp.be Then
            Return True
        Else
            Return False
        End If

    End Function
End Class
