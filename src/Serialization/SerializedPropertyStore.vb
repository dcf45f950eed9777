' Reads a UInt32 total size, then parses SerializedPropertyStorage blocks one after another from
' the same reader, keeping only blocks that produced at least one property. Reading stops when a
' block reports a terminator or the position reaches the end of the stated size. Too little input
' sets IsError, while exceptions during parsing are swallowed and leave the blocks collected so
' far.
Namespace Serialization
	Public Class SerializedPropertyStore
		Private _codePage As Integer
		Private _storage As List(Of SerializedPropertyStorage)
		Private _isError As Boolean
		Private _storeSize As UInt32

		Public Sub New(ByVal br As IO.BinaryReader, ByVal codePage As Integer)
			_codePage = codePage
			_storage = New List(Of SerializedPropertyStorage)
			deserialize(br)
		End Sub

		Public ReadOnly Property PropertyStorage As List(Of SerializedPropertyStorage)
			Get
				Return _storage
			End Get
		End Property

		Public Property IsError As Boolean
			Get
				Return _isError
			End Get
			Set(value As Boolean)
				_isError = value
			End Set
		End Property

		Public ReadOnly Property StoreSize As UInt32
			Get
				Return _storeSize
			End Get
		End Property

		Private Sub deserialize(ByVal br As IO.BinaryReader)
			Dim startPosition As Long
			Dim endPosition As Long
			Dim sps As SerializedPropertyStorage

			' At least 42 bytes must remain after the current position. For example, with a stream
			' length of 100 and a position of 60, the check computes 100 - 1 - 60 = 39, which is
			' below 41, so IsError is set.
			If (br.BaseStream.Length - 1 - br.BaseStream.Position) < 41 Then
				_isError = True
				Return
			End If

			Try
				_storeSize = br.ReadUInt32()
				startPosition = br.BaseStream.Position
				' endPosition is the last byte covered by the stated size, counted from just after
				' the size field.
				endPosition = startPosition + StoreSize - 1
				If _storeSize = 0UI Then Return
				Do
					sps = New SerializedPropertyStorage(br, _codePage)
					If sps.TerminatorFound Then Exit Do
					'add propertyStorage if the PropertyStorage has any property
					If sps.Properties.Count > 0 Then
						_storage.Add(sps)
					End If
				Loop While br.BaseStream.Position < endPosition
			Catch
				'skip
			End Try
		End Sub

	End Class
End Namespace
