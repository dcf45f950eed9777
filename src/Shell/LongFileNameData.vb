' Reads a long-file-name block from a stream at an offset fixed at construction. The block is a
' fixed header of version, type, two date stamps and a flag, followed by a name whose start
' depends on the version. The public ReadFrom satisfies IBinaryReadable by forwarding the stored
' offset to the private overload, which does the seeking and parsing.
Imports System.IO

Imports RENLAVO.Utilities.Extensions.BinaryReaderExtension

Namespace Shell
Public Class LongFileNameData
    Implements IBinaryReadable
#Region " Private Members "
    Private m_Offset As Long

    Private m_Accessed As DateTime
    Private m_Created As DateTime
    Private m_Flag As Integer
    Private m_Name As String = String.Empty
    Private m_Type As Integer
    Private m_Version As Integer
#End Region

#Region " Constructor "
    Public Sub New(offset As Long)
        m_Offset = offset
    End Sub
#End Region

#Region " Public Properties "
    Public ReadOnly Property Accessed As DateTime
        Get
            Return m_Accessed
        End Get
    End Property
    Public ReadOnly Property Created As DateTime
        Get
            Return m_Created
        End Get
    End Property
    Public ReadOnly Property Flag As Integer
        Get
            Return m_Flag
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property
    Public ReadOnly Property Type As Integer
        Get
            Return m_Type
        End Get
    End Property
    Public ReadOnly Property Version As Integer
        Get
            Return m_Version
        End Get
    End Property
#End Region

#Region " Public Methods "
    Public Overloads Sub ReadFrom(reader As System.IO.BinaryReader) Implements IBinaryReadable.ReadFrom
        Me.ReadFrom(reader, m_Offset)
    End Sub
    Public Overrides Function ToString() As String
        Return String.Format("Version: {0}; Type: {1}; Flag: {2:X4}", Me.Version, Me.Type, Me.Flag)
    End Function
#End Region

#Region " Private Methods "
    Private Overloads Sub ReadFrom(reader As System.IO.BinaryReader, offset As Long)
        If reader Is Nothing Then
            Throw New ArgumentNullException("Uninitialised stream reader")
        End If
        ' The fixed header read below spans 16 bytes, and this check demands at least 18 bytes
        ' from the offset; with a 100-byte stream the largest accepted offset is 82.
        If offset < 0 OrElse offset > reader.BaseStream.Length - 18 Then
            Throw New ArgumentOutOfRangeException("Invalid long file name offset")
        End If

        Try
            reader.BaseStream.Seek(offset, SeekOrigin.Begin)
            m_Version = reader.ReadInt16()
            m_Type = reader.ReadInt16()
            ' This 16-bit value between the type and the creation stamp is read only to advance
            ' the position.
            reader.ReadInt16()
            m_Created = DateConverter.FromWinDos(reader.ReadUInt32())
            m_Accessed = DateConverter.FromWinDos(reader.ReadUInt32())
            m_Flag = reader.ReadInt16()
            ' Each known version puts the name at a fixed distance from the offset, from +18 for
            ' version 3 (the 16-byte header plus two more bytes) up to +44 for version 9. Any
            ' other version is logged, and the name is then read from the current position, right
            ' after the flag.
            Select Case m_Version
                Case 3
                    reader.BaseStream.Seek(offset + 18, SeekOrigin.Begin)
                Case 7
                    reader.BaseStream.Seek(offset + 36, SeekOrigin.Begin)
                Case 8
                    reader.BaseStream.Seek(offset + 40, SeekOrigin.Begin)
                Case 9
                    reader.BaseStream.Seek(offset + 44, SeekOrigin.Begin)
                Case Else
                    Console.WriteLine("Unsupported long file name version: {0}", m_Version)
            End Select
            m_Name = reader.ReadNullTerminatedUnicodeString()

        Catch
            Throw
        End Try
    End Sub
#End Region

End Class
End Namespace
