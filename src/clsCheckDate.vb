''' <summary>Declared by ReturnBalance (EvneVex.2.vb), which calls no member of it.</summary>
Public Class clsCheckDate
End Class
