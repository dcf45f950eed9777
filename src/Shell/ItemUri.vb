' Parses a URI shell item's data: a flag byte, an Int32 code page and a URL string from the front,
' then an optional fragment located through a 16-bit count stored in the last two bytes. Errors
' are logged to the console instead of thrown, so callers read whatever fields were set before the
' failure.
Imports System.IO

Imports RENLAVO.Utilities.Extensions.BinaryReaderExtension
Imports RENLAVO.Utilities.Extensions.ByteArrayExtension

Namespace Shell
Public Class ItemUri
#Region " Private Members "
    Private m_RootFolder As ItemRootFolder
    Private m_CodePage As Int32
    Private m_Flag As Byte
    Private m_Fragment As String = String.Empty
    Private m_Url As String = String.Empty
#End Region

#Region " Constructor "
    Public Sub New(rootFolder As ItemRootFolder)
        m_RootFolder = rootFolder
    End Sub
#End Region

#Region " Public Properties "
    Public ReadOnly Property CodePage As Int32
        Get
            Return m_CodePage
        End Get
    End Property
    Public ReadOnly Property Flag As Byte
        Get
            Return m_Flag
        End Get
    End Property
    Public ReadOnly Property Fragment As String
        Get
            Return m_Fragment
        End Get
    End Property
    Public ReadOnly Property Url As String
        Get
            Return m_Url
        End Get
    End Property
#End Region

#Region " Public Methods "
    Public Sub ReadFrom(data() As Byte)
        Try
            Using reader As New BinaryReader(data.ToMemoryStream)
                ' Byte 0 is skipped, so the flag is at offset 1, the code page at offsets 2–5, and
                ' the URL starts at offset 6.
                reader.BaseStream.Seek(1, SeekOrigin.Begin)
                m_Flag = reader.ReadByte()
                If m_Flag <> &H80 Then
                    Console.WriteLine("Unexpected value for flag. Value: {0}", m_Flag)
                End If

                m_CodePage = reader.ReadInt32()
                m_Url = reader.ReadNullTerminatedUnicodeString()

                ' Once the trailing Int16 is read, the reader sits at the end of the data when it
                ' is handed to ExtraUriData. Trailing bytes 0x10 0x00 give 16, while values of
                ' 0x8000 or more read as negative and skip the fragment. Data shorter than two
                ' bytes makes this seek throw, which is caught below and leaves Fragment empty.
                reader.BaseStream.Seek(-2, SeekOrigin.End)
                Dim extraData As Integer = reader.ReadInt16()
                If extraData > 0 Then
                    Dim extra As New ExtraUriData(extraData)
                    extra.ReadFrom(reader)
                    m_Fragment = extra.Fragment
                End If
            End Using

        Catch x As Exception
            Console.WriteLine(x.ToString())
        End Try
    End Sub
#End Region

End Class
End Namespace
