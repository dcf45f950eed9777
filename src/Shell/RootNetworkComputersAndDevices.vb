' Rebuilds a path for an item ID list rooted at Network Computers and Devices, appending
' components in list order to one StringBuilder created in the constructor. Network share entries
' add the share name with a trailing backslash and record the network type and description. Folder
' entries add a name and backslash, and file entries add the name and supply timestamps and
' attributes. Entry types with no Case in the Select contribute nothing and are not logged.
Imports System.IO
Imports System.Text

Namespace Shell
Public Class RootNetworkComputersAndDevices
    Implements IShellItem

#Region " Private Members "
    Private m_RootFolder As ItemRootFolder
    ''' <summary>
    ''' Created once per instance and only appended to, so repeated ProcessItemIdList calls extend
    ''' the same path.
    ''' </summary>
    Private m_FullPath As StringBuilder

    Private m_Accessed As DateTime
    Private m_Attributes As FileAttributes
    Private m_Created As DateTime

    Private m_Description As String = String.Empty
    Private m_LastModified As DateTime
    Private m_NetworkType As String = String.Empty
#End Region

#Region " Constructor "
    Public Sub New(rootFolder As ItemRootFolder)
        m_RootFolder = rootFolder
        m_FullPath = New StringBuilder()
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
    Public ReadOnly Property Description As String
        Get
            Return m_Description
        End Get
    End Property
    Public ReadOnly Property DisplayName As String Implements IShellItem.DisplayName
        Get
            Return "Network Computers and Devices"
        End Get
    End Property
    Public ReadOnly Property FullPath As String Implements IShellItem.FullPath
        Get
            Return m_FullPath.ToString()
        End Get
    End Property
    Public ReadOnly Property LastModified As DateTime
        Get
            Return m_LastModified
        End Get
    End Property
    Public ReadOnly Property NetworkType As String
        Get
            Return m_NetworkType
        End Get
    End Property
#End Region

#Region " Public Methods "
    Public Sub ProcessItemIdList(shellItems As List(Of ItemID)) Implements IShellItem.ProcessItemIdList
        ' With share "S", folder "D" and file "f" in that order, the path becomes "S\D\f". A file
        ' entry placed before a folder would put the folder name after the file name.
        For Each item As ItemID In shellItems
            Dim itemType As ItemIDType = item.Type
            Select Case itemType
                Case ItemIDType.RootFolder
                    Continue For

                Case ItemIDType.SerializedPropertyStore
                    Me.ProcessPropertyStore(item)

                Case ItemIDType.NetworkShare
                    Me.ProcessNetworkShare(item)

                Case ItemIDType.FolderEntry
                    Me.ProcessFolderEntry(item)

                Case ItemIDType.FileEntry
                    Me.ProcessFileEntry(item)
            End Select
        Next

    End Sub
#End Region

#Region " Private Methods "
    Private Sub ProcessPropertyStore(item As ItemID)
    End Sub
    Private Sub ProcessNetworkShare(item As ItemID)
        Try
            Dim netShare As New ItemNetworkShare(m_RootFolder)
            netShare.ReadFrom(item.Data)
            ' An empty share name adds no backslash, so this step never adds an empty segment.
            ' NetworkType and Description are still overwritten, and a later share replaces an
            ' earlier one's values.
            If Not String.IsNullOrEmpty(netShare.Name) Then
                m_FullPath.Append(netShare.Name)
                m_FullPath.Append("\"c)
            End If
            m_NetworkType = netShare.NetworkType
            m_Description = netShare.Description

        Catch x As Exception
            ' A failure while reading one entry is only logged, so the loop continues and the path
            ' simply lacks that component.
            Console.WriteLine(x.ToString())
        End Try
    End Sub
    Private Sub ProcessFolderEntry(item As ItemID)
        Try
            Dim folderEntry As New ItemPathComponent(m_RootFolder)
            folderEntry.ReadFrom(item.Data)
            If Not String.IsNullOrEmpty(folderEntry.LongName) Then
                m_FullPath.Append(folderEntry.LongName)
                m_FullPath.Append("\"c)
            End If

        Catch x As Exception
            Console.WriteLine(x.ToString())
        End Try
    End Sub
    Private Sub ProcessFileEntry(item As ItemID)
        Try
            Dim fileEntry As New ItemPathComponent(m_RootFolder)
            fileEntry.ReadFrom(item.Data)
            ' The file name is appended with no trailing separator and no empty check, and its
            ' timestamps and attributes replace any from an earlier file entry.
            m_FullPath.Append(fileEntry.LongName)
            m_Accessed = fileEntry.Accessed
            m_Attributes = fileEntry.Attributes
            m_Created = fileEntry.Created
            m_LastModified = fileEntry.LastModified

        Catch x As Exception
            Console.WriteLine(x.ToString())
        End Try
    End Sub
#End Region

End Class
End Namespace
