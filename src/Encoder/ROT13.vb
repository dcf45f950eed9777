' Rotates ASCII letters 13 places within their case, so encoding twice restores ASCII text. Other
' bytes pass through unchanged, Encoding.ASCII turns non-ASCII characters into "?" first, and null
' or empty input gives an empty string.
Namespace Encoder

	Public Class ROT13
		Public Shared Function Encode(ByVal data As String) As String
			If String.IsNullOrEmpty(data) Then Return String.Empty
			Dim bytes = System.Text.Encoding.ASCII.GetBytes(data)
			Dim result = New Byte(bytes.Length - 1) {}
			For i = 0 To bytes.Length - 1
				Dim unencoded As Byte = bytes(i)
				Select Case unencoded
					Case 65 To 77, 97 To 109
						result(i) = unencoded + 13
					Case 78 To 90, 110 To 122
						result(i) = unencoded - 13
					Case Else
						result(i) = unencoded
				End Select
			Next
			Return System.Text.Encoding.ASCII.GetString(result)
		End Function
	End Class
End Namespace
