' Builds the display path for an item ID list rooted at Internet Explorer. Each entry is
' dispatched by type: root-folder entries are skipped, URI entries are parsed by ItemUri, and any
' other type is logged with its numeric value.
Namespace Shell
Public Class RootInternetExplorer
    Implements IShellItem

#Region " Private Members "
    Private m_RootFolder As ItemRootFolder
    Private m_CodePage As Int32
    Private m_Flag As Byte
    Private m_FullPath As String = String.Empty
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
    Public ReadOnly Property DisplayName As String Implements IShellItem.DisplayName
        Get
            Return "Internet Explorer"
        End Get
    End Property
    Public ReadOnly Property Flag As Byte
        Get
            Return m_Flag
        End Get
    End Property
    Public ReadOnly Property FullPath As String Implements IShellItem.FullPath
        Get
            Return m_FullPath
        End Get
    End Property
#End Region

#Region " Public Methods "
    Public Sub ProcessItemIdList(shellItems As List(Of ItemID)) Implements IShellItem.ProcessItemIdList
        ' Every URI entry overwrites CodePage, Flag and FullPath, so with several URI entries the
        ' last one wins.
        For Each item As ItemID In shellItems
            Dim itemType As ItemIDType = item.Type
            Select Case itemType
                Case ItemIDType.RootFolder
                    Continue For

                Case ItemIDType.Uri
                    Me.ProcessInternetUrl(item)

                Case Else
                    Console.WriteLine("Unexpected data type for node {0}", CInt(item.Type))
            End Select
        Next
    End Sub
#End Region

#Region " Private Methods "
    Private Sub ProcessInternetUrl(item As ItemID)
        Try
            Dim internetUrl As New ItemUri(m_RootFolder)
            internetUrl.ReadFrom(item.Data)
            m_CodePage = internetUrl.CodePage
            m_Flag = internetUrl.Flag
            ' FullPath is the URL with the fragment appended directly, with no separator: URL "a"
            ' and fragment "#b" give "a#b". Because ItemUri logs its own errors instead of
            ' throwing, values from partly parsed data are still copied here.
            m_FullPath = internetUrl.Url & internetUrl.Fragment

        Catch x As Exception
            Console.WriteLine(x.ToString())
        End Try
    End Sub
#End Region

End Class
End Namespace
