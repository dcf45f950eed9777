' Applies ROT13 to ASCII letters and also rotates digits by 5, so "a3" becomes "n8" and encoding
' again gives back the original. Null or empty input returns an empty string.
Namespace Encoder

	Public Class ROT18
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
					' Digits 0-4 add 5 and digits 5-9 subtract 5, e.g. "7" (55) becomes "2" (50).
					Case 48 To 52
						result(i) = unencoded + 5
					Case 53 To 57
						result(i) = unencoded - 5
					Case Else
						result(i) = unencoded
				End Select
			Next
			Return System.Text.Encoding.ASCII.GetString(result)
		End Function
	End Class
End Namespace
