Namespace Serialization
	''' <summary>
	''' One serialized property value with an integer name: an Int32 value size that counts the
	''' size field itself (0 ends the storage's list), the UInt32 property id, a reserved byte, then
	''' a typed value (16-bit type, 16-bit padding, the value). The reader is always left at the
	''' start plus the value size, so a type that is not read only leaves IsValid False.
	''' </summary>
	Public Class SerializedPropertyValue
		Private _codePage As Integer
		Private _id As UInt32
		Private _value As Object
		Private _isValid As Boolean
		Private _terminatorFound As Boolean

		Public Sub New(ByVal br As IO.BinaryReader, ByVal codePage As Integer)
			_codePage = codePage
			deserialize(br)
		End Sub

		Public ReadOnly Property Id As UInt32
			Get
				Return _id
			End Get
		End Property

		Public ReadOnly Property Value As Object
			Get
				Return _value
			End Get
		End Property

		Public ReadOnly Property IsValid As Boolean
			Get
				Return _isValid
			End Get
		End Property

		Public ReadOnly Property TerminatorFound As Boolean
			Get
				Return _terminatorFound
			End Get
		End Property

		Private Sub deserialize(ByVal br As IO.BinaryReader)
			Dim startPosition As Long = br.BaseStream.Position
			Dim length As Integer = br.ReadInt32()

			If length = 0 Then
				_terminatorFound = True
				Return
			End If

			_id = br.ReadUInt32()
			br.ReadByte() 'reserved
			Dim propertyType As UInt16 = br.ReadUInt16()
			br.ReadUInt16() 'padding

			_isValid = True
			Select Case propertyType
				Case &H2 : _value = br.ReadInt16()                                   'VT_I2
				Case &H3, &H16 : _value = br.ReadInt32()                             'VT_I4, VT_INT
				Case &HB : _value = br.ReadInt16() <> 0                              'VT_BOOL
				Case &H10 : _value = br.ReadSByte()                                  'VT_I1
				Case &H11 : _value = br.ReadByte()                                   'VT_UI1
				Case &H12 : _value = br.ReadUInt16()                                 'VT_UI2
				Case &H13, &H17 : _value = br.ReadUInt32()                           'VT_UI4, VT_UINT
				Case &H14 : _value = br.ReadInt64()                                  'VT_I8
				Case &H15 : _value = br.ReadUInt64()                                 'VT_UI8
				Case &H1E                                                            'VT_LPSTR: size in bytes, null included
					_value = Text.Encoding.GetEncoding(_codePage).GetString(br.ReadBytes(br.ReadInt32())).TrimEnd(Chr(0))
				Case &H1F                                                            'VT_LPWSTR: length in characters, null included
					_value = Text.Encoding.Unicode.GetString(br.ReadBytes(br.ReadInt32() * 2)).TrimEnd(Chr(0))
				Case &H40 : _value = DateConverter.FromFiletime(br.ReadInt64())      'VT_FILETIME
				Case &H48 : _value = New Guid(br.ReadBytes(16))                      'VT_CLSID
				Case Else : _isValid = False
			End Select

			br.BaseStream.Seek(startPosition + length, IO.SeekOrigin.Begin)
		End Sub

	End Class
End Namespace
