' Validates a root-folder shell item and unpacks its folder id byte and a 16-byte class identifier
' from its data. All three values are fixed at construction and exposed read-only.
Namespace Shell
Public Class ItemRootFolder
#Region " Private Members "
    Private m_ClsId As Guid
    Private m_Id As Byte
    Private m_FolderId As Byte
#End Region

#Region " Constructor "
    Public Sub New(item As ItemID)
        If item.IsEmpty Then
            Throw New ArgumentNullException("Uninitialised item data")
        End If
        ' Data indexes 1 through 17 are read below, so a Length of at least 18 is required before
        ' any read.
        If item.Length < 18 Then
            Throw New ArgumentOutOfRangeException("Invalid item data length")
        End If
        If item.Type <> ItemIDType.RootFolder Then
            Throw New IO.InvalidDataException("Invalid item data type")
        End If

        m_Id = item.Type
        m_FolderId = item.Data(1)
        ' Bytes 2 to 17 of the data are copied into a 16-element array. The Guid byte-array
        ' constructor reads the first three groups little-endian, so data bytes 2–5 form the first
        ' group in reverse order.
        Dim guidBytes(15) As Byte
        For i As Integer = 0 To 15
            guidBytes(i) = item.Data(i + 2)
        Next
        m_ClsId = New Guid(guidBytes)
    End Sub
#End Region

#Region " Public Properties "
    Public ReadOnly Property ClsId As Guid
        Get
            Return m_ClsId
        End Get
    End Property
    Public ReadOnly Property Id As Byte
        Get
            Return m_Id
        End Get
    End Property
    Public ReadOnly Property FolderId As Byte
        Get
            Return m_FolderId
        End Get
    End Property
#End Region

#Region " Public Methods "
    Public Overrides Function ToString() As String
        Return String.Format("Id: {0}; FolderId: {1}; CLSID: {2}", Me.Id, Me.FolderId, Me.ClsId)
    End Function
    Public Function GetDisplayName() As String
        Return "My Computer"
    End Function
#End Region

End Class
End Namespace
