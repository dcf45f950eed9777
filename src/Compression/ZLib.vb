Imports System.Runtime.InteropServices

Namespace Compression
  Public Class ZLib

#Region "Imports"
    <DllImport("zlib.dll", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function uncompress(ByVal dest() As Byte, ByRef destLen As Integer, ByVal source() As Byte, ByVal sourceLen As Integer) As Integer
    End Function

#End Region

    Public Shared Function Decompress(ByVal source() As Byte, ByVal originalLength As Integer) As Byte()

      Dim buffer(originalLength - 1) As Byte
      ' zlib answers 0 (Z_OK) on success, and a negative code for corrupt data or a buffer too small.
      Dim result As Integer = ZLib.uncompress(buffer, originalLength, source, source.Length)
      If result <> 0 Then Throw New IO.InvalidDataException(String.Format("zlib uncompress failed with code {0}.", result))
      Return buffer

    End Function

  End Class

End Namespace
