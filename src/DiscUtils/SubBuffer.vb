' Exposes a fixed-length window of a parent IBuffer as a buffer of its own, with window position 0
' mapped to parent position _first. Reads, writes and extent queries add _first before calling the
' parent, and extents coming back have _first subtracted so they are relative to the window.
' Readability, writability and flushing pass straight through to the parent.
Imports DiscUtils.Streams

Namespace DiscUtils


	Public Class SubBuffer
		Inherits Buffer

		Dim _first As Long

		Dim _length As Long

		Dim _parent As IBuffer

		''' <summary>
		''' Throws if the window would end past the parent's capacity; for example, first 100 and
		''' length 50 need a parent capacity of at least 150. The size is fixed afterwards, since
		''' SetCapacity always throws.
		''' </summary>
		Public Sub New(parent As IBuffer, first As Long, length As Long)
			_parent = parent
			_first = first
			_length = length
			If _first + _length > _parent.Capacity Then
				Throw New ArgumentException("Sub-buffer outside range of the parent buffer")
			End If
		End Sub

		Public Overrides ReadOnly Property CanRead As Boolean
			Get
				Return _parent.CanRead
			End Get
		End Property

		Public Overrides ReadOnly Property CanWrite As Boolean
			Get
				Return _parent.CanWrite
			End Get
		End Property

		Public Overrides ReadOnly Property Capacity As Long
			Get
				Return _length
			End Get
		End Property

		Public Overrides ReadOnly Property Extents As IEnumerable(Of StreamExtent)
			Get
				Return MapExtents(_parent.GetExtentsInRange(_first, _length))
			End Get
		End Property

		Public Overrides Sub Flush()
			_parent.Flush()
		End Sub

		Public Overrides Function GetExtentsInRange(start As Long, count As Long) As IEnumerable(Of StreamExtent)
			Dim underlyingStart = _first + start
			' The end is clamped to the window end, so a request running past Capacity only asks
			' the parent about bytes inside the window.
			Dim underlyingEnd = Math.Min(underlyingStart + count, _first + _length)
			Return MapExtents(_parent.GetExtentsInRange(underlyingStart, underlyingEnd - underlyingStart))
		End Function

		Public Overrides Function Read(pos As Long, buffer As Byte(), offset As Integer, count As Integer) As Integer
			If count < 0 Then
				Throw New ArgumentOutOfRangeException("count", "count cannot be negative")
			End If
			If pos >= _length Then
				Return 0
			Else
				' The count is cut to the bytes left in the window: with first 100 and length 50,
				' Read(40, …, 20) reads parent positions 140 to 149 and returns at most 10.
				Return _parent.Read(pos + _first, buffer, offset, CInt(Math.Min(count, Math.Min(_length - pos, Integer.MaxValue))))
			End If
		End Function

		Public Overrides Sub SetCapacity(value As Long)
			Throw New NotSupportedException("Capacity is fixed, cannot be changed")
		End Sub

		Public Overrides Sub Write(pos As Long, buffer As Byte(), offset As Integer, count As Integer)
			If count < 0 Then
				Throw New ArgumentOutOfRangeException("count", "count cannot be negative")
			End If
			If pos + count > _length Then
				Throw New ArgumentOutOfRangeException("pos", "Attempt to write outside buffer's range")
			End If
			_parent.Write(pos + _first, buffer, offset, count)
		End Sub

		Private Iterator Function MapExtents(extents As IEnumerable(Of StreamExtent)) As IEnumerable(Of StreamExtent)
			For Each extent In extents
				Yield New StreamExtent(extent.Start - _first, extent.Length)
			Next
		End Function

	End Class
End Namespace
