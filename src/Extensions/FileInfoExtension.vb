' Checks whether a file can be opened for reading or writing by actually opening it, and tests
' whether a file is empty.
Imports System.IO
Imports System.Runtime.CompilerServices

#Const EncryptStrings = "True"

Namespace Extensions

    <HideModuleName()> _
    Public Module FileInfoExtension

        ''' <summary>
        ''' Any failure to open, such as a missing file, no permission or a sharing conflict, gives
        ''' False.
        ''' </summary>
        <Extension()>
        Public Function CanRead(f As FileInfo) As Boolean

            Try

                Using s As FileStream = New FileStream(f.FullName, FileMode.Open, FileAccess.Read)
                    Return s.CanRead
                End Using

            Catch ex As Exception

            End Try

            Return False

        End Function

        ''' <summary>
        ''' FileMode.Open doesn't truncate and nothing is written, so the check leaves the contents
        ''' unchanged. It gives False when another process holds the file in a way that denies
        ''' writing.
        ''' </summary>
        <Extension()>
        Public Function CanWrite(f As FileInfo) As Boolean

            Try

                Using s As FileStream = New FileStream(f.FullName, FileMode.Open, FileAccess.Write)
                    Return s.CanWrite
                End Using
            Catch ex As Exception

            End Try

            Return False

        End Function

        ''' <summary>
        ''' FileInfo.Length throws when the file doesn't exist, so call this only for an existing
        ''' file.
        ''' </summary>
        <Extension()>
        Public Function IsZeroLength(f As FileInfo) As Boolean
            Return (f.Length = 0L)
        End Function

    End Module

End Namespace
