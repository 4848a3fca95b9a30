''' <summary>Match test for Array.FindIndex in MR_findval: Matches is True for the value held in Value.</summary>
Public Class ValueMatch
    Public Value As Int32

    Public Function Matches(ByVal x As Int32) As Boolean
        Return x = Value
    End Function
End Class
