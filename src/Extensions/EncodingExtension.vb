Imports System.Runtime.CompilerServices
Imports System.Text

Namespace Extensions

    <HideModuleName()> _
    Public Module EncodingExtension

        ''' <summary>
        ''' Returns string without the UTF-8 (BOM) preamble, if present.
        ''' </summary>
        ''' <param name="e"></param>
        ''' <param name="bytes">Data that may or may not have a UTF-8 preamble.</param>
        ''' <returns>Result without preamble.</returns>
        <Extension()>
        Public Function GetStringWithoutPreamble(e As Encoding, bytes As Byte()) As String

            If bytes Is Nothing Then
                Return String.Empty
            End If

            Dim preamble() As Byte = e.GetPreamble
            ' For UTF-8 the preamble is 3 bytes. Bytes that don't start with it, or an encoding
            ' with no preamble, give 0, so every byte is decoded.
            Dim preambleLength As Integer = If(bytes.Take(preamble.Length).SequenceEqual(preamble), preamble.Length, 0)
            Dim totalLength As Integer = bytes.Length

            ' __ Nothing after preamble

            If totalLength <= preambleLength Then
                Return String.Empty
            End If

            ' For example, 10 bytes that start with the UTF-8 preamble leave a 7-byte result.
            Dim result As Byte() = New Byte(totalLength - preambleLength - 1) {}

            Array.Copy(bytes, preambleLength, result, 0, totalLength - preambleLength)

            Return e.GetString(result)

        End Function

    End Module

End Namespace
