' Rotates printable ASCII from "!" (33) to "~" (126) by 47 places within that 94-character range.
' Spaces and control bytes are copied unchanged, and null or empty input gives an empty string.
Namespace Encoder

	Public Class ROT47
		Public Shared Function Encode(ByVal data As String) As String
			If String.IsNullOrEmpty(data) Then Return String.Empty
			Dim bytes = System.Text.Encoding.ASCII.GetBytes(data)
			Dim result = New Byte(bytes.Length - 1) {}
			For i = 0 To bytes.Length - 1
				Dim unencoded As Byte = bytes(i)
				If unencoded >= 33 AndAlso unencoded <= 126 Then
					Dim b As Byte = unencoded + 47
					' Wrapping subtracts 94, e.g. "~" (126) + 47 = 173 becomes 79, "O".
					If b > 126 Then b = (b - 126) + 32
					result(i) = b
				Else
					result(i) = unencoded
				End If
			Next
			Return System.Text.Encoding.ASCII.GetString(result)
		End Function
	End Class
End Namespace
