' Splits a quantity into whole cases and leftover units for a case size, returning text like "2-6"
' or just one part.
Imports vb = Microsoft.VisualBasic

Partial Public Class EvneVex

	Public Function CaseConv(ByVal noofcase As Double, ByVal qty As Double, Optional ByVal ReturnType As Integer = 0)
		On Error Resume Next
		Dim oErrorLog As New clsPmsErrorLog ' Error Log

		Dim dblQty As Double
		Dim strValue As String = ""
		Dim intCase As Integer = 0

		' CInt rounds the case size, so 12.4 becomes 12.
		intCase = CInt(noofcase)
		dblQty = CDbl(qty)

		' A zero quantity or a case size below 1 gives "0" for every ReturnType.
		If dblQty <> 0 And intCase > 0 Then
			If ReturnType = 0 Then
				strValue = LTrim(Str(Fix(dblQty / intCase)))
				If Fix(dblQty Mod intCase) <> 0 Then
					strValue = strValue & "-" & LTrim(Str(Fix(dblQty Mod intCase)))
				Else
					strValue = strValue & "-0"
				End If
			Else
				If ReturnType = 1 Then 'Return only case
					strValue = LTrim(Str(Fix(dblQty / intCase)))
				Else
					' No remainder, or a ReturnType above 2, returns empty text.
					If ReturnType = 2 Then 'Return only qty
						If Fix(dblQty Mod intCase) <> 0 Then
							strValue = LTrim(Str(Fix(dblQty Mod intCase)))
						End If
					End If
				End If
			End If
		Else
			strValue = "0"
		End If
		CaseConv = strValue
	End Function

End Class
