''' <summary>Match test for Array.Find in MR_findval: bf is True for the value held in be.</summary>
Public Class h
    Public be As Int32

    Public Function bf(ByVal x As Int32) As Boolean
        Return x = be
    End Function
End Class
