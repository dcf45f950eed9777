Imports System.IO

Namespace SourceUtils

    ' A read-only window of a given length over a stream, starting at a given offset of that stream.
    ' Each read positions the underlying stream itself.
    Public Class SubStream
        Inherits Stream

        Private baseStream As Stream
        Private windowOffset As Long
        Private windowLength As Long
        Private windowPosition As Long = 0

        Public Sub New(stream As Stream, offset As Long, length As Long)
            MyBase.New()

            If stream Is Nothing Then
                Throw New ArgumentNullException(NameOf(stream))
            End If

            baseStream = stream
            windowOffset = offset
            windowLength = length
        End Sub

        Public Overrides ReadOnly Property CanRead() As Boolean
            Get
                Return baseStream.CanRead
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek() As Boolean
            Get
                Return baseStream.CanSeek
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property Length() As Long
            Get
                Return windowLength
            End Get
        End Property

        Public Overrides Property Position() As Long
            Get
                Return windowPosition
            End Get
            Set(value As Long)
                Seek(value, SeekOrigin.Begin)
            End Set
        End Property

        Public Overrides Sub Flush()
        End Sub

        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            If windowPosition >= windowLength OrElse count <= 0 Then
                Return 0
            End If

            ' Read no further than the end of the window
            If count > windowLength - windowPosition Then
                count = CInt(windowLength - windowPosition)
            End If

            baseStream.Seek(windowOffset + windowPosition, SeekOrigin.Begin)
            Dim readLen As Integer = baseStream.Read(buffer, offset, count)
            windowPosition += readLen
            Return readLen
        End Function

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Dim newPosition As Long
            Select Case origin
                Case SeekOrigin.Current
                    newPosition = windowPosition + offset
                Case SeekOrigin.End
                    newPosition = windowLength + offset
                Case Else
                    newPosition = offset
            End Select

            If newPosition < 0 Then
                Throw New IOException("Seek before begin of stream")
            End If

            windowPosition = newPosition
            Return windowPosition
        End Function

        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub Write(buffer As Byte(), offset As Integer, count As Integer)
            Throw New NotSupportedException()
        End Sub

    End Class

End Namespace
