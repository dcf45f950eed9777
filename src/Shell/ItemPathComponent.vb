Imports System.IO

Imports RENLAVO.Utilities.Extensions.BinaryReaderExtension
Imports RENLAVO.Utilities.Extensions.ByteArrayExtension

Namespace Shell
''' <summary>
''' A file or folder entry item: type byte, an unknown byte, file size, FAT modified date and time,
''' attributes, the short name padded to an even offset, then the &amp;HBEEF0004 extension block
''' with the long name and the created and accessed times. Without that block the short name is
''' the long name and those times stay unset.
''' </summary>
Public Class ItemPathComponent
#Region " Private Members "
    Private Const ExtensionSignature As UInt32 = &HBEEF0004UI

    Private m_RootFolder As ItemRootFolder
    Private m_Accessed As DateTime
    Private m_Attributes As FileAttributes
    Private m_Created As DateTime
    Private m_LastModified As DateTime
    Private m_LongName As String = String.Empty
#End Region

#Region " Constructor "
    Public Sub New(rootFolder As ItemRootFolder)
        m_RootFolder = rootFolder
    End Sub
#End Region

#Region " Public Properties "
    Public ReadOnly Property Accessed As DateTime
        Get
            Return m_Accessed
        End Get
    End Property
    Public ReadOnly Property Attributes As FileAttributes
        Get
            Return m_Attributes
        End Get
    End Property
    Public ReadOnly Property Created As DateTime
        Get
            Return m_Created
        End Get
    End Property
    Public ReadOnly Property LastModified As DateTime
        Get
            Return m_LastModified
        End Get
    End Property
    Public ReadOnly Property LongName As String
        Get
            Return m_LongName
        End Get
    End Property
#End Region

#Region " Public Methods "
    Public Sub ReadFrom(data() As Byte)
        Using reader As New BinaryReader(data.ToMemoryStream)
            ' Type flag &H04 marks a Unicode short name.
            Dim isUnicode As Boolean = (reader.ReadByte() And &H4) <> 0
            reader.ReadByte()
            reader.ReadUInt32() ' file size
            m_LastModified = DateConverter.FromWinDos(reader.ReadUInt32())
            m_Attributes = CType(reader.ReadUInt16(), FileAttributes)
            ' The short name is the long name until an extension block gives one.
            If isUnicode Then
                m_LongName = reader.ReadNullTerminatedUnicodeString()
            Else
                m_LongName = reader.ReadNullTerminatedAnsiString(Text.Encoding.Default.CodePage)
            End If
            If reader.BaseStream.Position Mod 2 = 1 Then
                reader.ReadByte()
            End If

            ' Extension block: size, version, signature. LongFileNameData starts at the version.
            Dim blockStart As Long = reader.BaseStream.Position
            If reader.CanRead(8) Then
                reader.BaseStream.Seek(blockStart + 4, SeekOrigin.Begin)
                If reader.ReadUInt32() = ExtensionSignature Then
                    Dim longName As New LongFileNameData(blockStart + 2)
                    longName.ReadFrom(reader)
                    m_LongName = longName.Name
                    m_Created = longName.Created
                    m_Accessed = longName.Accessed
                End If
            End If
        End Using
    End Sub
#End Region

End Class
End Namespace
