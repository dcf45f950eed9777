Imports System.IO
Imports System.Text


Namespace Encoder

	Partial Public Class Ascii85
		Private Const LINE_LENGTH As Integer = 75

		Private _LineLength As Integer = LINE_LENGTH
		Private _CharBuffer As Byte()
		Private _ByteBuffer As Byte()
		Private _ActiveVal As UInteger = 0
		Private _StrCtr As Integer = 0
		Private _ZToken As Char = "z"c
		''' <summary>
		''' Weights 85^4 down to 85^0 of the five digits in a group, most significant first.
		''' </summary>
		Private _Pow85Values As UInteger() = {52200625UI, 614125UI, 7225UI, 85UI, 1UI}
		Private _EnforceMarks As Boolean

		'Constructors: 
		Public Sub New()
			EnforceMarks = True
			_CharBuffer = New Byte(4) {}
			_ByteBuffer = New Byte(3) {}
		End Sub

		'Properties: 
		Public Property EnforceMarks As Boolean
			Get
				Return _EnforceMarks
			End Get
			Set(value As Boolean)
				_EnforceMarks = value
			End Set
		End Property

		'Methods	: 
		Public Function Decode(ByVal s As String) As String
			Dim ptr As Integer 'Byte-Buffer Ptr 
			Dim ptr2 As Integer 'Original String Ptr 
			Dim chr As Char 'Current Char 
			Dim isChar As Boolean 'Is Char Data 
			Dim bytes As MemoryStream 'Decoded Data 
			'Reset Values 
			Call ClearValues()
			'Check for Marks 
			If EnforceMarks Then
				'Verify 
				If Not s.StartsWith("<~") Or Not s.EndsWith("~>") Then
					'Uho... 
					Throw New Exception("Invalid starting and/or ending marks detected as required by encoder used.")
				End If
				'Strip Starting Mark 
				If s.StartsWith("<~") Then
					' Both marks are required before either is stripped.
					s = s.Substring(2)
				End If
				'Strip Ending Mark 
				If s.EndsWith("~>") Then
					s = s.Substring(0, (s.Length - 2))
				End If
			End If
			'Create Streams 
			bytes = New MemoryStream
			'Populate Bytes 
			Try
				'Default Values 
				ptr = 0
				isChar = False
				ptr2 = 0
				'Loop 
				Do While (ptr2 < s.Length)
					'Get Current Char 
					chr = s(ptr2)
					'Special Case ("z" = "!!!!!") 
					If chr = _ZToken Then
						'<Should> always be first char, but lets be forgiving... 
						If ptr Then
							' 'z' stands for four zero bytes and is accepted only at a group
							' boundary, where ptr is 0.
							Throw New Exception("Invalid encoded string, special encoding token detected in middle of encoded data; possible embedded line-breaks?")
						End If
						'Add 5 BinaryNull-Values... 
						_ByteBuffer(0) = 0
						_ByteBuffer(1) = 0
						_ByteBuffer(2) = 0
						_ByteBuffer(3) = 0
						'Add Null-Bytes 
						bytes.Write(_ByteBuffer, 0, _ByteBuffer.Length)
						'Next 
						isChar = False
					Else
						Select Case chr
							'Skip Delimeters 
							Case ControlChars.Lf, ControlChars.Cr, ControlChars.Tab, ControlChars.NullChar, ControlChars.FormFeed, ControlChars.Back
								'Ignore 
								isChar = False
							Case Else
								'Verify 
								If ((chr < "!") Or (chr > "u")) Then
									' Valid digits run from "!" (value 0) to "u" (value 84).
									Throw New Exception("Invalid encoded string: " & chr & " is not a valid Ascii85 encoded character.")
								End If
								'Data 
								isChar = True
						End Select
					End If
					'Is Char 
					If isChar Then
						'Store Value 
						_ActiveVal += CUInt((Asc(chr) - 33) * _Pow85Values(ptr))
						'Next 
						ptr += 1
						'Check 
						If (ptr = _CharBuffer.Length) Then
							'Convert Back 
							Call CopyToByteBuffer()
							'Write 
							bytes.Write(_ByteBuffer, 0, _ByteBuffer.Length)
							'Clear 
							_ActiveVal = 0
							ptr = 0
						End If
					End If
					'Next Character 
					ptr2 += 1
				Loop
				'Check for Remaining Existing Bytes 
				If (ptr <> 0) Then
					'Uho... 
					If ptr = 1 Then
						' A lone leftover digit cannot encode a byte; n leftover digits (2 to 4)
						' yield n − 1 bytes.
						Throw New Exception("Invalid encoded string, single ascii85 char remaining.")
					End If
					'Adjust Ptr Back One... 
					ptr -= 1
					'Need to increase ActiveValue to 0xFF during decoding and then chop 
					'off those extra bytes...otherwise... 
					_ActiveVal += _Pow85Values(ptr)
					'Convert to Bytes 
					Call CopyToByteBuffer(ptr)
					'Process Values 
					For ctr As Integer = 0 To (ptr - 1) Step (1)
						'Write 
						bytes.WriteByte(_ByteBuffer(ctr))
					Next
				End If
				'Return Decoded Data 
				Return Encoding.UTF8.GetString(bytes.ToArray())
			Finally
				'Clean Up 
				If (Not bytes Is Nothing) Then bytes.Dispose()
			End Try
		End Function

		Public Function Encode(ByVal ba() As Byte) As String
			Dim sb As StringBuilder 'Return Value 
			Dim ptr As Integer 'Pointer 
			Dim b As Byte 'Current Byte Value 
			Call ClearValues()
			'Return Value 
			sb = New StringBuilder(CInt(ba.Length * (_CharBuffer.Length / _ByteBuffer.Length)))
			_StrCtr = (0)
			'Append Header 
			If EnforceMarks Then Call Write(sb, "<~")
			ptr = 0
			_ActiveVal = 0
			'Encode Bytes 
			For Each b In ba
				'Set 
				If (ptr >= (_ByteBuffer.Length - 1)) Then
					'Set Last Bytes Value 
					_ActiveVal = _ActiveVal Or b
					'Check BinaryNulls 
					If (_ActiveVal = 0) Then
						'Write "z" to string output 
						Call Write(sb, _ZToken)
					Else
						'Encode 
						Call SetCharBufferValues(sb)
					End If
					'Clear 
					_ActiveVal = 0
					ptr = 0
					'Next 
				Else
					'Set Bytes Value 
					_ActiveVal = _ActiveVal Or (CUInt(b) << (24 - (8 * ptr)))
					'Next 
					ptr += 1
				End If
			Next
			'Encode Remaining Bytes 
			If (ptr > 0) Then
				'Do Bytes 
				Call SetCharBufferValues((ptr + 1), sb)
			End If
			'Append Footer 
			If EnforceMarks Then Call Write(sb, "~>")
			Return (sb.ToString)
		End Function

		'Helper Methods 
		Private Sub ClearValues()
			'Clear 
			Array.Clear(_CharBuffer, 0, _CharBuffer.Length)
			Array.Clear(_ByteBuffer, 0, _ByteBuffer.Length)
			_ActiveVal = 0
			_StrCtr = 0
		End Sub

		Private Sub SetCharBufferValues(ByVal sb As StringBuilder)
			Call SetCharBufferValues(_CharBuffer.Length, sb)
		End Sub
		'Designed for New Encoding... (this is why we start from the end 
		'of the charArray and work backwards until we get to the beginning) 

		Private Sub SetCharBufferValues(ByVal count As Integer, ByVal sb As StringBuilder)
			Dim ctr As Integer 'Current Index 
			'Set 
			For index As Integer = (_CharBuffer.Length - 1) To 0 Step (-1)
				_CharBuffer(index) = (CByte(((_ActiveVal Mod 85) + 33)))
				_ActiveVal = CUInt((_ActiveVal \ 85))
			Next
			'Write 
			For ctr = 0 To (count - 1) Step (1)
				'Set Value into Byte 
				Call Write(sb, Chr(_CharBuffer(ctr)))
			Next
		End Sub
		'Designed for Decoding... 

		Private Sub CopyToByteBuffer()
			Call CopyToByteBuffer(_ByteBuffer.Length)
		End Sub

		Private Sub CopyToByteBuffer(ByVal count As Integer)
			For ctr As Integer = 0 To (count - 1) Step (1)
				'Set Values 
				_ByteBuffer(ctr) = ((_ActiveVal >> (24 - (ctr * 8))) And 255UL)
			Next
		End Sub
	End Class
End Namespace
