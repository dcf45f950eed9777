Imports System.IO

Imports RENLAVO.Utilities.Extensions.BinaryReaderExtension

Namespace Shell
''' <summary>
''' The extra data at the end of a Uri item: the fragment as Unicode text, in the given number of
''' bytes just before the item's last two bytes.
''' </summary>
Public Class ExtraUriData
#Region " Private Members "
    Private m_Size As Integer
    Private m_Fragment As String = String.Empty
#End Region

#Region " Constructor "
    Public Sub New(extraData As Integer)
        m_Size = extraData
    End Sub
#End Region

#Region " Public Properties "
    Public ReadOnly Property Fragment As String
        Get
            Return m_Fragment
        End Get
    End Property
#End Region

#Region " Public Methods "
    Public Sub ReadFrom(reader As BinaryReader)
        reader.BaseStream.Seek(-(m_Size + 2), SeekOrigin.End)
        m_Fragment = reader.ReadUnicodeStringWithMaxLength(m_Size)
    End Sub
#End Region

End Class
End Namespace
