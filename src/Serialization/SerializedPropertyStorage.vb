' Parses one property-storage block from a shared reader: an Int32 size, a fixed signature Int32,
' a 16-byte format GUID, then SerializedPropertyValue records. Valid records are added by Id until
' a record reports a terminator or the block's end is reached. A zero size, a signature mismatch
' or any exception sets TerminatorFound, which the enclosing store uses to stop reading blocks.
Namespace Serialization
	Public Class SerializedPropertyStorage
		Private _codePage As Integer
		Private _formatId As Guid
		Private _properties As Dictionary(Of UInt32, Object)
		Private _terminatorFound As Boolean

		Public Sub New(ByVal br As IO.BinaryReader, ByVal codePage As Integer)
			_codePage = codePage
			_properties = New Dictionary(Of UInt32, Object)
			deserialize(br)
		End Sub

		Public ReadOnly Property FormatId As Guid
			Get
				Return _formatId
			End Get
		End Property

		Public ReadOnly Property Properties As Dictionary(Of UInt32, Object)
			Get
				Return _properties
			End Get
		End Property

		Public ReadOnly Property TerminatorFound As Boolean
			Get
				Return _terminatorFound
			End Get
		End Property

		Public Overrides Function ToString() As String
			Return String.Format("FormattId: '{0}'", _formatId.ToString)
		End Function

		Private Sub deserialize(ByVal br As IO.BinaryReader)
			Dim startPosition As Long
			Dim length As Integer
			Dim endPosition As Long
			Dim spv As SerializedPropertyValue

			Try
				startPosition = br.BaseStream.Position

				length = br.ReadInt32()
				' endPosition is the block's last byte. With a start of 100 and a size of 40 it is
				' 139, and the loop continues while the position is below 139.
				endPosition = startPosition + length - 1
				If length = 0 Then
					_terminatorFound = True
					Return
				End If

				If br.ReadInt32() <> &H53505331 Then
					_terminatorFound = True
					Return
				End If

				_formatId = New Guid(br.ReadBytes(16))
				Do
					spv = New SerializedPropertyValue(br, _codePage)
					If spv.TerminatorFound Then Exit Do
					If spv.IsValid Then
						_properties.Add(spv.Id, spv.Value)
					End If
				Loop While br.BaseStream.Position < endPosition

				' Jumps past the whole block even if the records stopped early, so the next block
				' starts at a known offset.
				br.BaseStream.Seek(startPosition + length, IO.SeekOrigin.Begin)
			Catch
				' A repeated Id in Add, or a read past the end of the stream, also ends up here
				' and marks the block as a terminator.
				_terminatorFound = True
			End Try
		End Sub

	End Class
End Namespace
