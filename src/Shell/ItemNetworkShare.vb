Imports System.IO

Imports RENLAVO.Utilities.Extensions.BinaryReaderExtension
Imports RENLAVO.Utilities.Extensions.ByteArrayExtension

Namespace Shell
''' <summary>
''' A network location item: type byte, an unknown byte, flags, then the location (share path) and
''' the description (flag &amp;H80) and comment (flag &amp;H40) as null-terminated ANSI text.
''' </summary>
Public Class ItemNetworkShare
#Region " Private Members "
    Private m_RootFolder As ItemRootFolder
    Private m_Name As String = String.Empty
    Private m_Description As String = String.Empty
    Private m_NetworkType As String = String.Empty
#End Region

#Region " Constructor "
    Public Sub New(rootFolder As ItemRootFolder)
        m_RootFolder = rootFolder
    End Sub
#End Region

#Region " Public Properties "
    Public ReadOnly Property Description As String
        Get
            Return m_Description
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property
    Public ReadOnly Property NetworkType As String
        Get
            Return m_NetworkType
        End Get
    End Property
#End Region

#Region " Public Methods "
    Public Sub ReadFrom(data() As Byte)
        Using reader As New BinaryReader(data.ToMemoryStream)
            ' The low nibble of the type byte names the kind of location.
            Select Case reader.ReadByte() And &HF
                Case 1
                    m_NetworkType = "Domain/Workgroup"
                Case 2
                    m_NetworkType = "Server"
                Case 3
                    m_NetworkType = "Share"
                Case 6
                    m_NetworkType = "Microsoft Windows Network"
                Case 7
                    m_NetworkType = "Entire Network"
                Case Else
                    m_NetworkType = "Unknown"
            End Select
            reader.ReadByte()
            Dim flags As Byte = reader.ReadByte()

            Dim codePage As Integer = Text.Encoding.Default.CodePage
            m_Name = reader.ReadNullTerminatedAnsiString(codePage)
            ' The comment (flag &H40) that may follow is not read: nothing asks for it.
            If (flags And &H80) <> 0 Then
                m_Description = reader.ReadNullTerminatedAnsiString(codePage)
            End If
        End Using
    End Sub
#End Region

End Class
End Namespace
