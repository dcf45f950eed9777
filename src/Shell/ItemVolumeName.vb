' Parses a volume-name shell item: it skips the first byte, reads a null-terminated name decoded
' with code page 65001 (UTF-8), and keeps every remaining byte in Data.
Imports System.IO

Imports RENLAVO.Utilities.Extensions.BinaryReaderExtension
Imports RENLAVO.Utilities.Extensions.ByteArrayExtension

Namespace Shell
Public Class ItemVolumeName
#Region " Private Members "
    Private m_RootFolder As ItemRootFolder
    Private m_Name As String = String.Empty
    Private m_Data() As Byte
#End Region

#Region " Constructor "
    Public Sub New(rootFolder As ItemRootFolder)
        m_RootFolder = rootFolder
    End Sub
#End Region

#Region " Public Properties "
    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property
    Public ReadOnly Property Data() As Byte()
        Get
            Return m_Data
        End Get
    End Property
#End Region

#Region " Public Methods "
    Public Sub ReadFrom(data() As Byte)
        Try
            Using reader As New BinaryReader(data.ToMemoryStream)
                reader.BaseStream.Seek(1, SeekOrigin.Begin)
                m_Name = reader.ReadNullTerminatedAnsiString(65001)
                m_Data = reader.ReadToEnd()
            End Using

        Catch
            ' The exception propagates to the caller. Name and Data keep whatever was assigned
            ' before the failure, and Data stays Nothing if the name read fails.
            Throw
        End Try
    End Sub
#End Region

End Class
End Namespace
