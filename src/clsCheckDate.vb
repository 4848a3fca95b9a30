''' <summary>Declared by ReturnBalance, which calls no member of it.</summary>
Public Class clsCheckDate
End Class
