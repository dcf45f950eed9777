Imports System.Text


Namespace Encoder

	Partial Public Class Ascii85

		''' <summary>
		''' Appends s to the output. When s would carry the current line past _LineLength characters,
		''' a line break comes first, so a line never ends inside the "&lt;~" or "~&gt;" marks and the
		''' output never ends with a break. _StrCtr counts the characters on the current line.
		''' </summary>
		Private Sub Write(ByVal sb As StringBuilder, ByVal s As String)
			If (_LineLength > 0) AndAlso (_StrCtr > 0) AndAlso ((_StrCtr + s.Length) > _LineLength) Then
				sb.Append(ControlChars.CrLf)
				_StrCtr = 0
			End If
			sb.Append(s)
			_StrCtr += s.Length
		End Sub

		Private Sub Write(ByVal sb As StringBuilder, ByVal c As Char)
			Call Write(sb, CStr(c))
		End Sub
	End Class
End Namespace
