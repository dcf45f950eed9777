Imports System.IO
Imports System.Runtime.CompilerServices

#Const EncryptStrings = "True"

Namespace Extensions

    <HideModuleName()> _
      Public Module DirectoryInfoExtension

        <Extension()>
        Public Function IsWritable(di As DirectoryInfo) As Boolean

            ' GetRandomFileName creates no file. Its name is the probe name inside di.
            Dim tempName As String = System.IO.Path.GetRandomFileName()
            Dim fullname As String = di.FullName

            Try
                ' Creating and deleting a real file is the probe. Only the three access-related
                ' exception types return False; other exceptions reach the caller.
                Using fs As FileStream = System.IO.File.Create(Path.Combine(fullname, tempName))
                End Using

                System.IO.File.Delete(Path.Combine(fullname, tempName))

                Return True

            Catch ex As UnauthorizedAccessException

                Return False

            Catch ex As AccessViolationException

                Return False

            Catch ex As IOException

                Return False

            End Try

        End Function

        ''' <summary>
        ''' GetDirectoryList
        ''' </summary>
        ''' <param name="di"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Extension()>
        Public Function GetDirectoryList(di As DirectoryInfo) As List(Of String)

            ' This is the parent of di, so the list holds the parent's path segments. For example,
            ' C:\a\b gives "C:" and "a". A root has no parent and gives an empty list.
            Dim directory As String = Path.GetDirectoryName(di.FullName)
            Dim list As List(Of String) = New List(Of String)

            If directory IsNot Nothing Then list.AddRange(directory.Split(Path.DirectorySeparatorChar))

            Return list

        End Function

        <Extension()>
        Public Function IsEmpty(di As DirectoryInfo) As Boolean

            ' Stops after the first file rather than listing them all. Subfolders are not counted,
            ' so a folder holding only subfolders counts as empty.
            Using files As IEnumerator(Of FileInfo) = di.EnumerateFiles().GetEnumerator

                Return Not files.MoveNext()

            End Using

        End Function

    End Module

End Namespace
