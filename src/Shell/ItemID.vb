Namespace Shell
''' <summary>
''' One shell item. The bytes given include the 2-byte size; Data holds the rest, so Data(0) is the
''' type byte.
''' </summary>
Public Class ItemID
#Region " Private Members "
    Private m_Data() As Byte
    Private m_Type As ItemIDType = ItemIDType.Unknown
#End Region

#Region " Constructor "
    Public Sub New(bytes() As Byte)
        If bytes Is Nothing OrElse bytes.Length <= 2 Then
            m_Data = New Byte() {}
        Else
            m_Data = New Byte(bytes.Length - 3) {}
            Array.Copy(bytes, 2, m_Data, 0, m_Data.Length)
            ' Cast straight from the byte, so unlisted types keep their value.
            m_Type = CType(m_Data(0), ItemIDType)
        End If
    End Sub
#End Region

#Region " Public Properties "
    Public ReadOnly Property Data As Byte()
        Get
            Return m_Data
        End Get
    End Property
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return m_Data.Length = 0
        End Get
    End Property
    Public ReadOnly Property Length As Integer
        Get
            Return m_Data.Length
        End Get
    End Property
    Public ReadOnly Property Type As ItemIDType
        Get
            Return m_Type
        End Get
    End Property
#End Region

End Class
End Namespace
