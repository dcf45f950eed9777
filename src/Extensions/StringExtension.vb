' Extension helpers for strings, string arrays and lists, byte counts and time spans.
' HideModuleName lets callers use them without naming the module. The four Contains...Chars
' validators share one contract: they return True when they find an offending character and pass
' back, through outValue, the part of the input before it. On null or empty input they return
' False and never touch outValue. ContainsHexDigits relies on IsHexDigit.
' ContainsNonPrintableChars and TruncateAtNonPrintableChars share nonPrintableCharsArray.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms

Namespace Extensions
	<HideModuleName>
	Public Module StringExtension

#Region " variables "

		Private Const strDay As String = "day"
		Private Const strDays As String = "days"
		Private Const strHr As String = "hr"
		Private Const strHrs As String = "hrs"
		Private Const strMin As String = "min"
		Private Const strMins As String = "mins"
		Private Const strSec As String = "sec"
		Private Const strSecs As String = "secs"
		Private Const strMB As String = "MB"
		Private Const strKB As String = "KB"
		Private Const strGB As String = "GB"
		Private Const strTB As String = "TB"
		Private Const strPB As String = "PB"
		''' <summary>
		''' VB string literals have no escapes, so this is the four characters backslash, r,
		''' backslash, n, and strTAB below is backslash and t; Unescape turns these literal
		''' sequences into real control characters.
		''' </summary>
		Private Const strNL As String = "\r\n"
		Private Const strTAB As String = "\t"
		''' <summary>
		''' Codes 9 through 13 are left out, so tab, line feed, vertical tab, form feed and carriage
		''' return do not count as non-printable; code 127 is also absent.
		''' </summary>
		Private ReadOnly nonPrintableCharsArray As Char() = {Convert.ToChar(0), Convert.ToChar(1), Convert.ToChar(2), Convert.ToChar(3), Convert.ToChar(4), Convert.ToChar(5), Convert.ToChar(6), Convert.ToChar(7), Convert.ToChar(8), Convert.ToChar(14), Convert.ToChar(15), Convert.ToChar(16), Convert.ToChar(17), Convert.ToChar(18), Convert.ToChar(19), Convert.ToChar(20), Convert.ToChar(21), Convert.ToChar(22), Convert.ToChar(23), Convert.ToChar(24), Convert.ToChar(25), Convert.ToChar(26), Convert.ToChar(27), Convert.ToChar(28), Convert.ToChar(29), Convert.ToChar(30), Convert.ToChar(31)}

#End Region

		''' <summary>
		''' Indicates whether the specified string occurs within this string, using the specified comparison rules.
		''' </summary>
		''' <param name="source"></param>
		''' <param name="value">The string to seek.</param>
		''' <param name="comparisonType">One of the enumeration values that specifies the rules to use in the comparison.</param>
		''' <returns></returns>
		<Extension>
		Public Function Contains(ByVal source As String, ByVal value As String, ByVal comparisonType As StringComparison) As Boolean
			' An empty value is found at index 0, so it yields True; a Nothing source throws
			' because IndexOf is called on it.
			Return (source.IndexOf(value, comparisonType) <> -1)
		End Function
		<Extension>
		Public Function ContainsHexDigits(ByVal inValue As String) As Boolean
			' None includes any characters except for [0-9a-f]
			' ------------------------------------------------
			If String.IsNullOrEmpty(inValue) = True Then Return False

			' Every character must pass, so "1aF" gives True and "1g" gives False; the empty case
			' was already answered False above.
			For Each c As Char In inValue
				If Not IsHexDigit(c) Then Return False
			Next

			Return True
		End Function
		<Extension>
		Public Function ContainsInvalidPathChars(ByVal inValue As String,
								ByRef outValue As String) As Boolean
			If String.IsNullOrEmpty(inValue) = True Then Return False

			' Only the platform's invalid path character set is searched; file-name-only
			' characters such as wildcards may not be in it.
			Dim iPos As Integer = inValue.IndexOfAny(IO.Path.GetInvalidPathChars)
			If iPos >= 0 Then
				' The prefix before the first invalid character; an invalid first character yields
				' an empty string.
				outValue = inValue.Substring(0, iPos)
				Return True
			Else
				outValue = inValue
				Return False
			End If
		End Function
		'''<summary>
		''' Returns True if inValue contains characters not valid for a URI,
		''' and sets outValue to the part of inValue before the first of them.
		''' Reference: http://tools.ietf.org/html/rfc3986
		'''</summary>
		' ----------------------------------------------------------------------------
		<Extension>
		Public Function ContainsInvalidUriChars(ByVal inValue As String,
								ByRef outValue As String) As Boolean

			'Excludes all characters < 32, > 126, and is a "Separator" filters out <space>
			'-----------------------------------------------------------------
			If String.IsNullOrEmpty(inValue) = True Then Return False

			' outValue is preset so it holds the whole input when nothing offending is found.
			outValue = inValue
			Dim c As Char
			Dim iPos As Integer
			For i As Integer = 0 To inValue.Length - 1
				c = inValue(i)

				' Control characters (0-31 and 127-159), Unicode separators such as space, and
				' anything above 126 all fail, so "ab c" returns True with outValue "ab".
				If Char.IsControl(c) OrElse
				Char.IsSeparator(c) OrElse
				Convert.ToInt32(c) > 126 Then
					' iPos is incremented in step with i, so it always equals i here and the
					' substring is exactly the text before the offending character.
					outValue = inValue.Substring(0, iPos)
					Return True
				End If

				iPos += 1
			Next
			Return False
		End Function
		'''<summary>
		''' Returns True if inValue contains characters not valid for a URI,
		''' and sets outValue to the part of inValue before the first of them.
		''' Reference: http://tools.ietf.org/html/rfc3986
		'''</summary>
		' ----------------------------------------------------------------------------
		<Extension>
		Public Function ContainsInvalidUriChars(ByVal inValue As String,
								ByVal allowWhiteSpace As Boolean,
								ByRef outValue As String) As Boolean

			'Excludes < 32, > 126, and is a "Separator" but can include spaces
			'-----------------------------------------------------------------
			If String.IsNullOrEmpty(inValue) = True Then Return False

			outValue = inValue
			Dim c As Char
			Dim iPos As Integer
			For i As Integer = 0 To inValue.Length - 1
				c = inValue(i)
				' With allowWhiteSpace the separator test is skipped, so plain spaces pass, but
				' tab is still a control character and a non-breaking space (160) still fails the
				' above-126 test.
				If allowWhiteSpace = True Then
					If Char.IsControl(c) OrElse Convert.ToInt32(c) > 126 Then
						outValue = inValue.Substring(0, iPos)
						Return True
					End If
				Else
					If Char.IsControl(c) OrElse
					Char.IsSeparator(c) OrElse
					Convert.ToInt32(c) > 126 Then
						outValue = inValue.Substring(0, iPos)
						Return True
					End If
				End If
				iPos += 1
			Next

			Return False
		End Function
		<Extension>
		Public Function ContainsNonPrintableChars(ByVal value As String, ByRef outValue As String) As Boolean
			If String.IsNullOrEmpty(value) = True Then Return False

			' Same character set as TruncateAtNonPrintableChars; when nothing is found outValue is
			' left as the caller passed it.
			Dim index As Integer = value.IndexOfAny(nonPrintableCharsArray)
			If index > -1 Then
				outValue = value.Substring(0, index)
				Return True
			Else
				Return False
			End If
		End Function
		<Extension>
		Public Function ContainsUpperChars(ByVal inValue As String) As Boolean
			If String.IsNullOrEmpty(inValue) = True Then Return False

			For Each c As Char In inValue
				If Char.IsUpper(c) Then Return True
			Next
			Return False
		End Function
		<Extension>
		Public Function GetMD5Hash(ByVal value As String) As String
			' Nothing is hashed as the empty string, so the method never throws for null input.
			If String.IsNullOrEmpty(value) = True Then value = String.Empty

			' Text is hashed as UTF-8 bytes, so the same string always yields the same digest
			' regardless of the system code page.
			Dim utf8 = New UTF8Encoding()
			Dim encodedBytes = utf8.GetBytes(value)
			Dim hash As Byte() = Nothing
			Using md5 As MD5 = MD5.Create()
				hash = md5.ComputeHash(encodedBytes)
			End Using
			' BitConverter gives uppercase hex pairs joined by hyphens, 47 characters for the
			' 16-byte digest, not the common unbroken lowercase form.
			Return System.BitConverter.ToString(hash)
		End Function
		' -----------------------------------------------------------------------------------------------
		<Extension>
		Public Function HasIndexOf(ByVal source As String(), ByVal index As Integer) As Boolean
			' True only when 0 <= index < Count; with three elements, index 2 gives True and index
			' 3 gives False, and a Nothing source gives False instead of throwing.
			If source Is Nothing OrElse
			index <= -1 OrElse
			source.Count <= index Then Return False

			Return True
		End Function

		<Extension>
		Public Function HasIndexOf(ByVal source As List(Of String), ByVal index As Integer) As Boolean
			If source Is Nothing OrElse
			index <= -1 OrElse
			source.Count <= index Then Return False

			Return True
		End Function
		<Extension>
		Public Function IsHexDigit(ByVal c As Char) As Boolean
			'True if c is in 0..9, A..F, or a..f, otherwise false
			'----------------------------------------------------
			If Char.IsDigit(c) = True Then Return True

			' Lowercasing first lets 'A' through 'F' match the lowercase cases.
			Dim value As String = c.ToString.ToLowerInvariant
			Select Case value
				Case "a", "b", "c", "d", "e", "f"
					Return True
				Case Else
					Return False
			End Select
		End Function

		<Extension>
		Public Function IsNullOrEmpty(ByVal source As String()) As Boolean
			' Nothing and a zero-length array both count as empty; an array holding only empty
			' strings does not.
			If source Is Nothing OrElse
			source.Count = 0 Then Return True

			Return False
		End Function
		''' <summary>
		''' Removes the trailing Environment.NewLine string from a string.
		''' </summary>
		''' <param name="value"></param>
		''' <returns></returns>
		<Extension>
		Public Function RemoveTrailingNewline(ByVal value As String) As String

			' Nothing comes back as String.Empty, never Nothing.
			If String.IsNullOrEmpty(value) = True Then Return String.Empty

			' Only one trailing Environment.NewLine is removed, so two newlines at the end leave
			' one, and a lone line feed is kept where NewLine is two characters.
			If value.EndsWith(Environment.NewLine) = True Then
				Return value.Substring(0, value.Length - Environment.NewLine.Length)
			Else
				Return value
			End If
		End Function
		''' <summary>
		''' Replaces a substring in a string with another substring.
		''' </summary>
		''' <param name="originalString">The string to be modified.</param>
		''' <param name="index">The starting index to begin the search.</param>
		''' <param name="length">The length of the substring to replace.</param>
		''' <param name="replacementString">The string to replace the substring with.</param>
		''' <returns></returns>
		<Extension>
		Public Function ReplaceSubstring(ByVal originalString As String,
								ByVal index As Integer,
								ByVal length As Integer,
								ByVal replacementString As String) As String

			' An empty or Nothing source returns String.Empty before index and length are checked.
			If String.IsNullOrEmpty(originalString) = True Then Return String.Empty

			' index must point at an existing character, so inserting at the very end (index =
			' Length) is rejected.
			If index < 0 OrElse index > (originalString.Length - 1) Then
				Throw New ArgumentException("Index cannot be null and must be greater than -1 and less than the length of the source string.")
			End If
			' Example: "abcdef" with index 2, length 3 and replacement "XY" removes "cde" and
			' gives "abXYf".
			If (index + length) > originalString.Length Then
				Throw New ArgumentException("Length exceeds the length of the source string.")
			End If

			Dim output As New StringBuilder(originalString)
			output.Remove(index, length)
			output.Insert(index, replacementString)

			Return output.ToString
		End Function
		<Extension>
		Public Function ToFormattedString(ByVal value As Long,
								ByVal numberOfDigits As Integer) As String
			Dim result As Double
			Dim os As String
			' Thresholds are 1024^2, 1024^3, 1024^4 and 1024^5; anything below 1 MiB, including
			' zero and negatives, is shown in KB, so 512 with two digits gives "0.50 KB".
			Select Case value
				Case Is < 1048576
					result = value / 1024
					' 1572864 with numberOfDigits 1 falls into the MB case and gives "1.5 MB"; the
					' decimal separator follows the current culture.
					os = result.ToString("F" & CStr(numberOfDigits)) & " " & strKB
				Case Is < 1073741824
					result = value / 1048576
					os = result.ToString("F" & CStr(numberOfDigits)) & " " & strMB
				Case Is < 1099511627776
					result = value / 1073741824
					os = result.ToString("F" & CStr(numberOfDigits)) & " " & strGB
				Case Is < 1125899906842624
					result = value / 1099511627776
					os = result.ToString("F" & CStr(numberOfDigits)) & " " & strTB
				Case Else
					result = value / 1125899906842624
					os = result.ToString("F" & CStr(numberOfDigits)) & " " & strPB
			End Select
			Return os
		End Function
		<Extension>
		Public Function ToFormattedString(ByVal value As Long) As String
			Dim result As Double
			Dim os As String
			Select Case value
				Case Is < 1048576
					result = value / 1024
					' "F" with no precision uses the current culture's NumberDecimalDigits, so the
					' digit count is not fixed here.
					os = result.ToString("F") & " " & strKB
				Case Is < 1073741824
					result = value / 1048576
					os = result.ToString("F") & " " & strMB
				Case Is < 1099511627776
					result = value / 1073741824
					os = result.ToString("F") & " " & strGB
				Case Is < 1125899906842624
					result = value / 1099511627776
					os = result.ToString("F") & " " & strTB
				Case Else
					result = value / 1125899906842624
					os = result.ToString("F") & " " & strPB
			End Select
			Return os
		End Function
		<Extension>
		Public Function ToFormattedString(ByVal value As ULong) As String
			Dim result As Double
			Dim os As String
			' Same unit thresholds as the Long overloads; an unsigned value cannot fall below zero
			' into the KB case.
			Select Case value
				Case Is < 1048576
					result = value / 1024
					os = result.ToString("F") & " " & strKB
				Case Is < 1073741824
					result = value / 1048576
					os = result.ToString("F") & " " & strMB
				Case Is < 1099511627776
					result = value / 1073741824
					os = result.ToString("F") & " " & strGB
				Case Is < 1125899906842624
					result = value / 1099511627776
					os = result.ToString("F") & " " & strTB
				Case Else
					result = value / 1125899906842624
					os = result.ToString("F") & " " & strPB
			End Select
			Return os
		End Function
		<Extension>
		Public Function ToFormattedString(ByVal span As TimeSpan) As String
			Dim value As String = String.Empty
			Try
				Dim d As Integer = span.Days
				' Negative components match no case and add nothing; milliseconds are ignored, so
				' 500 ms ends as "0 secs".
				Select Case d
					Case Is > 1
						value = span.Days.ToString & " " & strDays
					Case 1
						value = span.Days.ToString & " " & strDay
				End Select

				Dim h As Integer = span.Hours
				Select Case h
					Case Is > 1
						If String.IsNullOrEmpty(value) Then
							value = span.Hours.ToString & " " & strHrs
						Else
							value += ", " & span.Hours.ToString & " " & strHrs
						End If
					Case 1
						If String.IsNullOrEmpty(value) Then
							value = span.Hours.ToString & " " & strHr
						Else
							value += ", " & span.Hours.ToString & " " & strHr
						End If
				End Select

				' Once there are days, minutes and seconds are dropped: 1 day, 2 h, 5 min gives "1
				' day, 2 hrs".
				If span.Days > 0 Then Return value

				Dim m As Integer = span.Minutes
				Select Case m
					Case Is > 1
						If String.IsNullOrEmpty(value) Then
							value = span.Minutes.ToString & " " & strMins
						Else
							value += ", " & span.Minutes.ToString & " " & strMins
						End If
					Case 1
						If String.IsNullOrEmpty(value) Then
							value = span.Minutes.ToString & " " & strMin
						Else
							value += ", " & span.Minutes.ToString & " " & strMin
						End If
				End Select

				' With hours present, seconds are dropped: 2 h 3 min 10 s gives "2 hrs, 3 mins".
				If span.Hours > 0 Then Return value

				Dim s As Integer = span.Seconds
				Select Case s
					Case Is > 1
						If String.IsNullOrEmpty(value) Then
							value = span.Seconds.ToString & " " & strSecs
						Else
							value += ", " & span.Seconds.ToString & " " & strSecs
						End If
					Case 1
						If String.IsNullOrEmpty(value) Then
							value = span.Seconds.ToString & " " & strSec
						Else
							value += ", " & span.Seconds.ToString & " " & strSec
						End If
					' Zero seconds is written only when minutes are also zero, which here means
					' the value is still empty, so a zero span gives "0 secs" and 3 min 0 s stays
					' "3 mins".
					Case 0
						If span.Minutes = 0 Then
							value = span.Seconds.ToString & " " & strSecs
						End If
				End Select
			Catch
				' Any exception returns whatever part of the text was already built.
				Return value
			End Try
			Return value
		End Function
		<Extension>
		Public Function ToMegabytes(ByVal value As Long) As String
			' Always divides by 1024^2 whatever the size, so 524288 gives "0.50 MB" under a
			' two-decimal culture.
			Return (value / 1048576).ToString("F") & " MB"
		End Function
		<Extension>
		Public Function Truncate(ByVal value As String, ByVal maxLength As Integer) As String
			' Unlike most methods here, Nothing is returned as Nothing rather than String.Empty.
			If String.IsNullOrEmpty(value) Then Return value

			' A negative maxLength on a non-empty string makes Substring throw
			' ArgumentOutOfRangeException.
			Return If((value.Length <= maxLength), value, value.Substring(0, maxLength))
		End Function
		<Extension>
		Public Function TruncateAtNonPrintableChars(ByVal value As String) As String
			If String.IsNullOrEmpty(value) = True Then Return String.Empty

			' Everything from the first listed control character on is dropped, so "ab", Chr(0),
			' "cd" gives "ab".
			Dim index As Integer = value.IndexOfAny(nonPrintableCharsArray)
			If index >= 0 Then
				Return value.Substring(0, index)
			Else
				Return value
			End If
		End Function
		<Extension>
		Public Function Unescape(ByVal value As String) As String
			If String.IsNullOrEmpty(value) Then value = String.Empty

			' Newlines are replaced before tabs; a lone literal backslash-r that is not followed
			' by backslash-n is left unchanged.
			Return value.Replace(strNL, Environment.NewLine).Replace(strTAB, Convert.ToChar(Keys.Tab))
		End Function

	End Module
End Namespace
