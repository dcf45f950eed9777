' True when offset names an existing byte of the stream, that is 0 to Length - 1, so an empty
' stream has no valid offset.
Imports System.IO
Imports System.Runtime.CompilerServices

Namespace Extensions

    <HideModuleName()> _
      Public Module StreamExtension

        <Extension()>
        Public Function HasOffset(s As Stream, ByVal offset As Long) As Boolean
            Return (offset > -1 AndAlso offset < s.Length)
        End Function


    End Module

End Namespace
