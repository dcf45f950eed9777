' Rebuilds a file-system path for an item ID list rooted at My Computer by walking the list in
' order and appending each component to one shared StringBuilder. Volume names are appended as
' read, folder names each get a trailing backslash, and the file entry adds its name and supplies
' the timestamps and attributes. Each item is parsed in its own Try, so a bad item is logged and
' the rest still contribute.
Imports System.IO
Imports System.Text

Namespace Shell
Public Class RootMyComputer
    Implements IShellItem

#Region " Private Members "
    Private m_RootFolder As ItemRootFolder
    ''' <summary>
    ''' The builder is only ever appended to, so calling ProcessItemIdList again extends the path
    ''' from the previous call.
    ''' </summary>
    Private m_FullPath As StringBuilder = New StringBuilder()

    Private m_Accessed As DateTime
    Private m_Attributes As FileAttributes
    Private m_Created As DateTime
    Private m_LastModified As DateTime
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
    Public ReadOnly Property DisplayName As String Implements IShellItem.DisplayName
        Get
            Return "My Computer"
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
#End Region

#Region " Public Methods "
    Public Sub ProcessItemIdList(shellItems As List(Of ItemID)) Implements IShellItem.ProcessItemIdList
        ' Entries are appended in list order, so a volume "V", folders "A" and "B" and file "f"
        ' give "VA\B\f". Unknown types are logged with their enum value and skipped.
        For Each item As ItemID In shellItems
            Dim itemType As ItemIDType = item.Type
            Select Case itemType
                Case ItemIDType.RootFolder
                    Continue For

                Case ItemIDType.VolumeName
                    Me.ProcessVolumeName(item)

                Case ItemIDType.FolderEntry
                    Me.ProcessFolderEntry(item)

                Case ItemIDType.FileEntry
                    Me.ProcessFileEntry(item)

                Case Else
                    Console.WriteLine("Unexpected data type for node {0}", item.Type)
            End Select
        Next
    End Sub
#End Region

#Region " Private Methods "
    Private Sub ProcessVolumeName(item As ItemID)
        Try
            Dim volumeName As New ItemVolumeName(m_RootFolder)
            volumeName.ReadFrom(item.Data)
            ' No separator is added after the volume name, so any separator between it and the
            ' first folder has to come from the volume name itself.
            If Not String.IsNullOrEmpty(volumeName.Name) Then
                m_FullPath.Append(volumeName.Name)
            End If

        Catch x As Exception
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
            ' The file name is appended without an empty check. The date and attribute properties
            ' keep their default values unless a file entry is read, and a later file entry
            ' overwrites an earlier one.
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
