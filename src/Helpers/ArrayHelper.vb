Imports System.Runtime.InteropServices

Namespace Helpers
    ''' <summary>
    ''' Contains a set of code snippets of useful snippets to
    ''' perform different array operations.
    ''' </summary>
    Public Class ArrayHelper

        Public Shared Function Concat(ByVal a As Byte(), ByVal b As Byte()) As Byte()
            ' When only one argument is Nothing, the other array instance itself is returned, not
            ' a copy.
            If a Is Nothing AndAlso b Is Nothing Then
                Return Nothing
            ElseIf a Is Nothing Then
                Return b
            ElseIf b Is Nothing Then
                Return a
            End If

            ' Concate two arrays
            Dim array As Byte() = New Byte(a.Length + b.Length - 1) {}
            System.Array.Copy(a, 0, array, 0, a.Length)
            ' b is placed right after a. For example, lengths 3 and 2 give 5 bytes, with b
            ' starting at index 3.
            System.Array.Copy(b, 0, array, a.Length, b.Length)
            Return array
        End Function

        ''' <summary>
        ''' Fix the Unicode "Bug" in .NET
        ''' Removes initial null character
        ''' Ignore this if you don't need to
        ''' convert Byte Arrays to UniCode Strings
        ''' </summary>
        ''' <param name="inBuffer"></param>
        ''' <returns></returns>
        Public Shared Function RemoveInitialNullByte(ByVal inBuffer As Byte()) As Byte()
            ' inBuffer must hold at least one byte. Only one leading zero is removed, so {0, 65,
            ' 0} gives {65, 0} and {0} gives an empty array.
            If inBuffer(0) = 0 Then
                Dim outBuffer As Byte() = New Byte(inBuffer.Length - 2) {}
                Array.Copy(inBuffer, 1, outBuffer, 0, outBuffer.Length)
                Return outBuffer
            Else
                Return inBuffer
            End If
        End Function
    End Class
End Namespace
