' Writes a Color as its alpha, red, green and blue values joined by "|" (such as "255|10|20|30")
' and parses that text back, giving white for empty or unreadable input.
Imports System.Drawing

Namespace Serialization
	Public Class Convert
		Public Shared Function FromColor(ByVal value As Color) As String
			Dim a(3) As String
			a(0) = CStr(value.A)
			a(1) = CStr(value.R)
			a(2) = CStr(value.G)
			a(3) = CStr(value.B)
			Return String.Join("|", a)
		End Function

		Public Shared Function ToColor(ByVal value As String) As Color
			If String.IsNullOrEmpty(value) Then
				Return Color.White
			End If
			Dim a As String() = value.Split("|"c)
			Dim rv As Color = Color.White
			' Fewer than four parts, a part that is not a number, or a channel outside 0 to 255
			' throws here, and white is returned.
			Try
				rv = Color.FromArgb(CInt(a(0)), CInt(a(1)), CInt(a(2)), CInt(a(3)))
			Catch
				Return rv
			End Try
			Return rv
		End Function
	End Class

End Namespace
