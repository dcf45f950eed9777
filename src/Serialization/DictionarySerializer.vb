' Converts dictionaries keyed by String or Int32, with mixed object values, to and from a binary
' layout: an Int32 key-type tag, an Int32 entry count, then for each entry its key, an Int32 value
' kind code and the value's payload. Serialize picks each kind with getValueKindFor and writes it
' with writeValue, and Deserialize checks the tag and rebuilds entries through readValue, so both
' sides must agree on kind codes and payload shapes. Lists and nested dictionaries recurse, and
' nested entries carry kind codes for both key and value. GetDictionaryType reads the tag so a
' caller can pick the matching Deserialize overload.
Imports RENLAVO.Utilities.Extensions


Namespace Serialization
	Public Class DictionarySerializer

#Region "Public Methods"

		''' <summary>
		''' Rebuilds a String-keyed dictionary written by the String overload of Serialize. A null
		''' or empty buffer, or a stored count below one, leaves the ByRef argument as Nothing. A
		''' wrong tag throws InvalidDataException, truncated data throws EndOfStreamException, and a
		''' repeated key throws ArgumentException from Add. The new dictionary is assigned before
		''' reading starts, so after a failure the caller's variable may already refer to a partly
		''' filled dictionary.
		''' </summary>
		Public Shared Sub Deserialize(ByVal buffer As Byte(), ByRef dictionary As Dictionary(Of String, Object))
			Dim dt As DictionaryType
			Dim key As String
			Dim index As Integer
			Dim value As Object
			Dim valueType As Integer

			If buffer.IsNullOrEmpty Then
				dictionary = Nothing
				Return
			End If

			dictionary = New Dictionary(Of String, Object)
			Try
				Using ms As New IO.MemoryStream(buffer)
					ms.Seek(0, IO.SeekOrigin.Begin)
					Using br As IO.BinaryReader = New IO.BinaryReader(ms, System.Text.Encoding.UTF8)
						' The first Int32 is the tag that Serialize writes, and it must say String
						' keys before any entry is read.
						dt = CType(br.ReadInt32(), DictionaryType)
						If dt <> DictionaryType.StringKey Then
							Throw New IO.InvalidDataException($"Used deserialization for keys of type string with dictionary of type {CInt(dt)}")
						End If
						Dim dictionaryItems As Integer = br.ReadInt32()
						' Serialize returns Nothing for an empty dictionary and never writes a
						' zero count, so a count below one only comes from other data and is
						' reported as Nothing.
						If dictionaryItems < 1 Then
							dictionary = Nothing
							Return
						End If

						For index = 0 To dictionaryItems - 1
							' String keys use BinaryWriter's length-prefixed UTF-8 form, which is
							' why the reader is built with UTF-8 encoding too.
							key = br.ReadString
							valueType = br.ReadInt32
							value = readValue(br, valueType)
							dictionary.Add(key, value)
						Next
					End Using
				End Using
			Catch
				Throw
			End Try

		End Sub

		''' <summary>
		''' Integer-key version of the method above, with the same handling of empty input, a wrong
		''' tag, a zero count and repeated keys. The only difference is that each key is read as a
		''' raw four-byte Int32.
		''' </summary>
		Public Shared Sub Deserialize(ByVal buffer As Byte(), ByRef dictionary As Dictionary(Of Int32, Object))
			Dim dt As DictionaryType
			Dim key As Integer
			Dim index As Integer
			Dim value As Object
			Dim valueType As Integer
			Dim dictionaryItems As Integer

			If buffer.IsNullOrEmpty Then
				dictionary = Nothing
				Return
			End If

			dictionary = New Dictionary(Of Integer, Object)
			Try
				Using ms As New IO.MemoryStream(buffer)
					ms.Seek(0, IO.SeekOrigin.Begin)
					Using br As IO.BinaryReader = New IO.BinaryReader(ms, System.Text.Encoding.UTF8)
						dt = CType(br.ReadInt32(), DictionaryType)
						If dt <> DictionaryType.IntegerKey Then
							Throw New IO.InvalidDataException($"Used deserialization for keys of type integer with dictionary of type {CInt(dt)}")
						End If
						dictionaryItems = br.ReadInt32()
						If dictionaryItems < 1 Then
							dictionary = Nothing
							Return
						End If
						For index = 0 To dictionaryItems - 1
							key = br.ReadInt32
							valueType = br.ReadInt32()
							value = readValue(br, valueType)
							dictionary.Add(key, value)
						Next
					End Using
				End Using
			Catch
				Throw
			End Try
		End Sub

		''' <summary>
		''' Returns the key-type tag from the first four bytes without creating a reader, so the
		''' caller can choose the matching Deserialize overload. A null buffer, or one shorter than
		''' four bytes, gives Unknown.
		''' </summary>
		Public Shared Function GetDictionaryType(ByVal buffer As Byte()) As DictionaryType
			If buffer.IsNullOrEmpty OrElse buffer.Length < 4 Then
				Return DictionaryType.Unknown
			End If
			Return CType(System.BitConverter.ToInt32(buffer, 0), DictionaryType)
		End Function

		''' <summary>
		''' Returns Nothing, not an empty array, for a null or empty dictionary. A value whose exact
		''' runtime type is not supported makes getValueKindFor throw ApplicationException before
		''' the array is returned.
		''' </summary>
		Public Shared Function Serialize(ByVal dictionary As Dictionary(Of Int32, Object)) As Byte()
			Dim vl As ValueKind
			Dim kindCode As Integer

			If dictionary Is Nothing OrElse dictionary.Count = 0 Then
				Return Nothing
			End If

			Try
				Using ms As New IO.MemoryStream
					Using bw = New IO.BinaryWriter(ms, System.Text.Encoding.UTF8)
						bw.Write(CInt(DictionaryType.IntegerKey))
						bw.Write(dictionary.Count)
						For Each kvp In dictionary
							vl = getValueKindFor(kvp.Value)
							kindCode = CInt(vl)
							bw.Write(kvp.Key)
							bw.Write(kindCode)
							writeValue(bw, kvp.Value, kindCode)
						Next
					End Using

					' Leaving the writer's Using block disposes the writer, so everything written
					' is in the stream. MemoryStream.ToArray still works after the stream has been
					' closed.
					Return ms.ToArray
				End Using
			Catch
				Throw
			End Try
		End Function

		''' <summary>
		''' String-key version of the method above. Keys are written with BinaryWriter's
		''' length-prefixed string form.
		''' </summary>
		Public Shared Function Serialize(ByVal dictionary As Dictionary(Of String, Object)) As Byte()
			Dim vl As ValueKind
			Dim kindCode As Integer

			If dictionary Is Nothing OrElse dictionary.Count = 0 Then
				Return Nothing
			End If

			Try
				Using ms As New IO.MemoryStream
					Using bw = New IO.BinaryWriter(ms, System.Text.Encoding.UTF8)
						bw.Write(CInt(DictionaryType.StringKey))
						bw.Write(dictionary.Count)
						For Each kvp In dictionary
							vl = getValueKindFor(kvp.Value)
							kindCode = CInt(vl)
							bw.Write(kvp.Key)
							bw.Write(kindCode)
							writeValue(bw, kvp.Value, kindCode)
						Next
					End Using

					Return ms.ToArray
				End Using
			Catch
				Throw
			End Try
		End Function

#End Region

#Region "Helper Methods"

		''' <summary>
		''' Maps a value to its kind code by exact runtime type, not by assignability. A subclass of
		''' List(Of Object) or a List(Of String) is rejected, and so is an enum value, whose GetType
		''' is the enum type rather than Int32. Nothing maps to VNull.
		''' </summary>
		Private Shared Function getValueKindFor(ByVal input As Object) As ValueKind
			Dim inputType As Type

			If input Is Nothing Then
				Return ValueKind.VNull
			End If

			inputType = input.GetType
			If inputType Is GetType(Byte) Then : Return ValueKind.VByte
			ElseIf inputType Is GetType(Byte()) Then : Return ValueKind.VByteArray
			ElseIf inputType Is GetType(Boolean) Then : Return ValueKind.VBoolean
			ElseIf inputType Is GetType(Char) Then : Return ValueKind.VChar
			ElseIf inputType Is GetType(Char()) Then : Return ValueKind.VCharArray
			ElseIf inputType Is GetType(Date) Then : Return ValueKind.VDate
			ElseIf inputType Is GetType(Decimal) Then : Return ValueKind.VDecimal
			ElseIf inputType Is GetType(Double) Then : Return ValueKind.VDouble
			ElseIf inputType Is GetType(Int16) Then : Return ValueKind.VInt16
			ElseIf inputType Is GetType(Int32) Then : Return ValueKind.VInt32
			ElseIf inputType Is GetType(Int32()) Then : Return ValueKind.VInt32Array
			ElseIf inputType Is GetType(Int64) Then : Return ValueKind.VInt64
			ElseIf inputType Is GetType(Int64()) Then : Return ValueKind.VInt64Array
			ElseIf inputType Is GetType(SByte) Then : Return ValueKind.VSByte
			ElseIf inputType Is GetType(Single) Then : Return ValueKind.VSingle
			ElseIf inputType Is GetType(String) Then : Return ValueKind.VString
			ElseIf inputType Is GetType(String()) Then : Return ValueKind.VStringArray
			ElseIf inputType Is GetType(UInt16) Then : Return ValueKind.VUInt16
			ElseIf inputType Is GetType(UInt32) Then : Return ValueKind.VUInt32
			ElseIf inputType Is GetType(UInt64) Then : Return ValueKind.VUInt64
			ElseIf inputType Is GetType(List(Of Object)) Then : Return ValueKind.VList
			ElseIf inputType Is GetType(Dictionary(Of String, Object)) Then : Return ValueKind.VDictionaryStringKey
			ElseIf inputType Is GetType(Dictionary(Of Integer, Object)) Then : Return ValueKind.VDictionaryIntegerKey
			ElseIf inputType Is GetType(Guid) Then : Return ValueKind.VGuid
			Else
				Throw New ApplicationException("Unanticipated value type has been added to the dictionary")
			End If

		End Function

		''' <summary>
		''' Reads one value payload for the given kind code, assuming the code has already been
		''' consumed, and leaves the reader just past the payload. Arrays, lists and dictionaries
		''' read an Int32 length first through readLength. Lists and nested dictionaries call back
		''' into this function for each element.
		''' </summary>
		Private Shared Function readValue(ByVal br As IO.BinaryReader, ByVal valueType As Integer) As Object
			Dim length As Integer
			Dim arrByte As Byte()
			Dim arrChar As Char()
			Dim arrInt32 As List(Of Integer)
			Dim arrInt64 As List(Of Int64)
			Dim arrString As List(Of String)
			Dim lst As List(Of Object)
			Dim k As Object
			Dim strDictionary As Dictionary(Of String, Object)
			Dim i As Integer
			Dim intDictionary As Dictionary(Of Integer, Object)
			Dim intKey As Object
			Dim vl As ValueKind

			' Nested lists and dictionaries recurse here, so deeply nested input throws
			' InsufficientExecutionStackException before the thread's stack runs out.
			System.Runtime.CompilerServices.RuntimeHelpers.EnsureSufficientExecutionStack()

			vl = CType(valueType, ValueKind)
			Select Case vl
				Case ValueKind.VBoolean : Return br.ReadBoolean()
				Case ValueKind.VByte : Return br.ReadByte()
				Case ValueKind.VByteArray
					length = readLength(br)
					arrByte = br.ReadBytes(length)
					Return arrByte
				Case ValueKind.VChar
					Return br.ReadChar()
				Case ValueKind.VCharArray
					length = readLength(br)
					arrChar = br.ReadChars(length)
					Return arrChar
				Case ValueKind.VDate
					' The Int64 is the value that writeValue produced with
					' DateConverter.ToFiletime, so both conversions must stay paired.
					Return DateConverter.FromFiletime(br.ReadInt64())
				Case ValueKind.VDecimal
					Return br.ReadDecimal()
				Case ValueKind.VDouble
					Return br.ReadDouble()
				Case ValueKind.VGuid
					' writeValue stores the 16-byte length before the bytes. The Guid constructor
					' throws ArgumentException if the length read here is not 16.
					length = readLength(br)
					Return New Guid(br.ReadBytes(length))
				Case ValueKind.VInt16
					Return br.ReadInt16()
				Case ValueKind.VInt32
					Return br.ReadInt32()
				Case ValueKind.VInt32Array
					length = readLength(br)
					arrInt32 = New List(Of Integer)
					' readLength counts elements against remaining bytes, but each element here
					' takes four bytes. For example, a length of 10 with 12 bytes left passes the
					' check, and then ReadInt32 throws EndOfStreamException on the fourth element.
					For i = 0 To length - 1
						arrInt32.Add(br.ReadInt32())
					Next
					Return arrInt32.ToArray
				Case ValueKind.VInt64
					Return br.ReadInt64()
				Case ValueKind.VInt64Array
					length = readLength(br)
					arrInt64 = New List(Of Long)
					For i = 0 To length - 1
						arrInt64.Add(br.ReadInt64())
					Next
					Return arrInt64.ToArray
				Case ValueKind.VSByte
					Return br.ReadSByte()
				Case ValueKind.VSingle
					Return br.ReadSingle()
				Case ValueKind.VString
					Return br.ReadString
				Case ValueKind.VStringArray
					length = readLength(br)
					arrString = New List(Of String)
					For i = 0 To length - 1
						arrString.Add(br.ReadString)
					Next
					Return arrString.ToArray
				Case ValueKind.VUInt16
					Return br.ReadUInt16()
				Case ValueKind.VUInt32
					Return br.ReadUInt32()
				Case ValueKind.VUInt64
					Return br.ReadUInt64()
				Case ValueKind.VList
					length = readLength(br)
					lst = New List(Of Object)
					For i = 0 To length - 1
						' Every list element carries its own kind code, so one list can hold
						' values of mixed types, including nested lists.
						valueType = br.ReadInt32()
						lst.Add(readValue(br, valueType))
					Next
					Return lst
				Case ValueKind.VDictionaryStringKey
					'Key is string, Value is object
					length = readLength(br)
					strDictionary = New Dictionary(Of String, Object)
					For i = 0 To length - 1
						'Read key, string value is expected
						valueType = br.ReadInt32()   'value type of key expected to be string, but readValue must know the type to deserialize the data
						'                            'read value will return a value of type string based on the valueType
						k = readValue(br, valueType)

						'Read value, any object value type is expected
						valueType = br.ReadInt32()   'value type of value, read value will deserialize based on the valueType
						Dim v As Object = readValue(br, valueType)

						' A key stored with kind VNull comes back as Nothing, and calling ToString
						' on it throws NullReferenceException. A repeated key throws
						' ArgumentException from Add.
						strDictionary.Add(k.ToString, v)
					Next
					Return strDictionary
				Case ValueKind.VDictionaryIntegerKey
					'Key is integer, Value is object
					length = readLength(br)
					intDictionary = New Dictionary(Of Integer, Object)
					For i = 0 To length - 1
						'Read key, integer value is expected
						valueType = br.ReadInt32()  'value type of key expected to be integer, but readValue must know the type to deserialize the data
						intKey = readValue(br, valueType)

						'Read value, any object value type is expected
						valueType = br.ReadInt32()  'value type of value, but readValue must know the type to deserialize the data
						Dim v As Object = readValue(br, valueType)

						' The key is converted with CInt, so a key stored under another numeric
						' kind still loads if it fits in Int32.
						intDictionary.Add(CInt(intKey), v)
					Next
					Return intDictionary
				' VNull has no payload, so nothing is consumed, which mirrors writeValue.
				Case ValueKind.VNull : Return Nothing
				Case ValueKind.VUnknown : Return Nothing
				Case Else : Return Nothing
			End Select
		End Function

		''' <summary>
		''' Reads an Int32 count and rejects it if it is negative or larger than the bytes left in
		''' the stream. For example, with a stream of 100 bytes at position 60, a count of 50 throws
		''' because only 40 bytes remain.
		''' </summary>
		Private Shared Function readLength(ByVal br As IO.BinaryReader) As Integer
			Dim value As Integer = br.ReadInt32()
			If value < 0 OrElse value > br.BaseStream.Length - br.BaseStream.Position Then
				Throw New IO.InvalidDataException($"Length {value} exceeds the remaining data")
			End If
			Return value
		End Function

		''' <summary>
		''' Writes the payload for a value whose kind code the caller has already written. valueType
		''' must match the value's own type as getValueKindFor reports it, or the casts below throw.
		''' Each case writes exactly the bytes that the same case in readValue consumes.
		''' </summary>
		Private Shared Sub writeValue(ByVal bw As IO.BinaryWriter, ByVal value As Object, ByVal valueType As Integer)
			Dim b As Boolean
			Dim bt As Byte
			Dim arrByte As Byte()
			Dim c As Char
			Dim arrChar As Char()
			Dim dt As Date
			Dim dc As Decimal
			Dim dbl As Double
			Dim guidValue As Guid
			Dim i16 As Int16
			Dim i32 As Int32
			Dim arrInt32 As Int32()
			Dim lst As List(Of Object)
			Dim kvp As KeyValuePair(Of String, Object)
			Dim kindCode As Integer
			Dim arrInt64 As Int64()
			Dim lng As Int64
			Dim sb As SByte
			Dim sing As Single
			Dim s As String
			Dim arrStr As String()
			Dim dictStr As Dictionary(Of String, Object)
			Dim u16 As UInt16
			Dim u32 As UInt32
			Dim u64 As UInt64
			Dim dictInt As Dictionary(Of Integer, Object)
			Dim kvpInt As KeyValuePair(Of Int32, Object)
			Dim vl As ValueKind

			vl = CType(valueType, ValueKind)
			Select Case vl
				Case ValueKind.VBoolean
					b = CBool(value)
					bw.Write(b)
				Case ValueKind.VByte
					bt = CByte(value)
					bw.Write(bt)
				Case ValueKind.VByteArray
					arrByte = CType(value, Byte())
					' BinaryWriter.Write(Byte()) writes no length of its own, so the element count
					' is written first for readValue.
					bw.Write(arrByte.Length)
					bw.Write(arrByte)
				Case ValueKind.VChar
					c = CChar(value)
					bw.Write(c)
				Case ValueKind.VCharArray
					arrChar = CType(value, Char())
					bw.Write(arrChar.Length)
					' The prefix is the character count, while the characters themselves are
					' written as UTF-8 bytes with no prefix.
					bw.Write(arrChar)
				Case ValueKind.VDate
					' The Kind is reset to Unspecified, so a Local or Utc date is passed to
					' DateConverter.ToFiletime as Unspecified. The reader gets back whatever
					' FromFiletime returns for that number.
					dt = DateTime.SpecifyKind(CDate(value), DateTimeKind.Unspecified)
					bw.Write(DateConverter.ToFiletime(dt))
				Case ValueKind.VDecimal
					dc = CDec(value)
					bw.Write(dc)
				Case ValueKind.VDouble
					dbl = CDbl(value)
					bw.Write(dbl)
				Case ValueKind.VGuid
					guidValue = CType(value, Guid)
					' ToByteArray gives 16 bytes, so the stored length is always 16.
					bw.Write(guidValue.ToByteArray.Length)
					bw.Write(guidValue.ToByteArray)
				Case ValueKind.VInt16
					i16 = CShort(value)
					bw.Write(i16)
				Case ValueKind.VInt32
					i32 = CInt(value)
					bw.Write(i32)
				Case ValueKind.VInt32Array
					arrInt32 = CType(value, Int32())
					bw.Write(arrInt32.Length)
					For Each i32 In arrInt32
						bw.Write(i32)
					Next
				Case ValueKind.VInt64
					lng = CLng(value)
					bw.Write(lng)
				Case ValueKind.VInt64Array
					arrInt64 = CType(value, Int64())
					bw.Write(arrInt64.Length)
					For Each lng In arrInt64
						bw.Write(lng)
					Next
				Case ValueKind.VSByte
					sb = CType(value, SByte)
					bw.Write(sb)
				Case ValueKind.VSingle
					sing = CSng(value)
					bw.Write(sing)
				Case ValueKind.VString
					s = CStr(value)
					bw.Write(s)
				Case ValueKind.VStringArray
					arrStr = CType(value, String())
					bw.Write(arrStr.Length)
					For Each s In arrStr
						bw.Write(s)
					Next
				Case ValueKind.VUInt16
					u16 = CUShort(value)
					bw.Write(u16)
				Case ValueKind.VUInt32
					u32 = CUInt(value)
					bw.Write(u32)
				Case ValueKind.VUInt64
					u64 = CULng(value)
					bw.Write(u64)
				Case ValueKind.VList
					lst = CType(value, List(Of Object))
					bw.Write(lst.Count)
					' Each element gets its own kind code and payload. The loop reuses the value
					' parameter, so after it ends the parameter no longer holds the list.
					For Each value In lst
						kindCode = CInt(getValueKindFor(value))
						bw.Write(kindCode)
						writeValue(bw, value, kindCode)
					Next
				Case ValueKind.VDictionaryStringKey
					dictStr = CType(value, Dictionary(Of String, Object))
					bw.Write(dictStr.Count)
					For Each kvp In dictStr
						' For a String-keyed dictionary the key's kind is VString, which is why
						' readValue gets a string back before it uses ToString.
						kindCode = CInt(getValueKindFor(kvp.Key))
						bw.Write(kindCode)
						'Write key as string value
						writeValue(bw, kvp.Key, kindCode)

						kindCode = CInt(getValueKindFor(kvp.Value))
						bw.Write(kindCode)
						writeValue(bw, kvp.Value, kindCode)
					Next
				Case ValueKind.VDictionaryIntegerKey
					dictInt = CType(value, Dictionary(Of Integer, Object))
					bw.Write(dictInt.Count)
					For Each kvpInt In dictInt
						kindCode = CInt(getValueKindFor(kvpInt.Key))
						bw.Write(kindCode)
						'Write key as integer value
						writeValue(bw, kvpInt.Key, kindCode)

						kindCode = CInt(getValueKindFor(kvpInt.Value))
						bw.Write(kindCode)
						writeValue(bw, kvpInt.Value, kindCode)
					Next
				' getValueKindFor never returns VUnknown, so this is only reached when a caller
				' passes that code directly.
				Case ValueKind.VUnknown
					Throw New ApplicationException("Serialization value is Unknown!")
				' Only the kind code written by the caller marks a null value, and readValue reads
				' nothing after it.
				Case ValueKind.VNull         'no other data to write
				Case Else         'no other data to write
			End Select
		End Sub

#End Region

	End Class

End Namespace
