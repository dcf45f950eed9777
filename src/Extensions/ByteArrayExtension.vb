' Helpers for byte arrays: bounds checks, comparison and search, joining and slicing, MD5 hashing,
' hex text and wrapping in a MemoryStream. Most are extension methods on Byte(); CanRead,
' ComputeHash and ComputeMD5 are plain module functions. Several build on each other: CanRead
' relies on HasIndexOf, IndexOfAll confirms each candidate with IsEqual, and IsEqual, IsMatch and
' Truncate start from IsNullOrEmpty. No state is kept between calls.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography

#Const EncryptStrings = "True"

Namespace Extensions

    <HideModuleName()> _
      Public Module ByteArrayExtension


        ''' <summary>
        ''' True when count bytes starting at index lie inside bytes. The index must itself be
        ''' valid, so even a zero count needs an existing index. For a 10-byte array, index 8 with
        ''' count 2 gives 8 + 2 = 10, not above 10, so True; count 3 gives 11 and False.
        ''' </summary>
        Public Function CanRead(ByVal bytes As Byte(), ByVal index As Integer, ByVal count As Integer) As Boolean

            If Not HasIndexOf(bytes, index) Then
                Return False

            ElseIf count < 0 Then
                Return False

            ElseIf (index + count) > bytes.Count Then
                Return False

            End If

            Return True

        End Function

        ''' <summary>
        ''' Returns the MD5 digest as hex text from ToByteString: two uppercase digits per byte
        ''' joined by hyphens, so 16 bytes give 47 characters.
        ''' </summary>
        Public Function ComputeHash(bytes As Byte()) As String

            Using csp As MD5CryptoServiceProvider = New MD5CryptoServiceProvider
                Return ToByteString(csp.ComputeHash(bytes)).Replace("Text", String.Empty)
            End Using

        End Function

        ''' <summary>
        ''' Gives the same digest as ComputeHash, but as the raw 16 bytes.
        ''' </summary>
        Public Function ComputeMD5(bytes As Byte()) As Byte()

            Using csp As MD5CryptoServiceProvider = New MD5CryptoServiceProvider
                Return csp.ComputeHash(bytes)
            End Using

        End Function

        ''' <summary>
        ''' Joins b after a into a new array. When either side is Nothing, the other array itself is
        ''' returned, not a copy, so later changes to it show in the result. Example: lengths 3 and
        ''' 2 give a 5-element array, with b starting at index 3.
        ''' </summary>
        <Extension()>
        Public Function Append(ByVal a As Byte(), ByVal b As Byte()) As Byte()

            If a Is Nothing AndAlso b Is Nothing Then
                Return Nothing

            ElseIf a Is Nothing Then
                Return b

            ElseIf b Is Nothing Then
                Return a

            End If

            ' VB declares the upper bound, so this array holds a.Length + b.Length elements.
            Dim c(a.Length + b.Length - 1) As Byte

            System.Array.Copy(a, 0, c, 0, a.Length)
            System.Array.Copy(b, 0, c, a.Length, b.Length)

            Return c

        End Function

        ''' <summary>
        ''' An empty array has no nonzero byte and gives True; a Nothing buffer throws when
        ''' enumerated.
        ''' </summary>
        <Extension()>
        Public Function ContainsOnlyNullBytes(buffer As Byte()) As Boolean

            For Each value As Byte In buffer

                If value <> 0 Then
                    Return False

                End If

            Next

            Return True

        End Function

        ''' <summary>
        ''' True only for 0 &lt;= index &lt; bytes.Length; a Nothing or empty array has no valid
        ''' index.
        ''' </summary>
        <Extension()>
        Public Function HasIndexOf(bytes As Byte(), index As Integer) As Boolean

            If index <= -1 Then
                Return False

            ElseIf bytes Is Nothing OrElse bytes.Length = 0 Then
                Return False

            ElseIf bytes.Count <= index Then
                Return False

            End If

            Return True

        End Function

        ''' <summary>
        ''' Finds every start position of pattern at or after startIndex, including overlapping
        ''' ones. Array.IndexOf jumps to each occurrence of the pattern's first byte, and the loop
        ''' stops once a match could no longer fit before the end. Example: bytes 1,1,1 with pattern
        ''' 1,1 give positions 0 and 1, then i = 2 is past 3 - 2 and the loop ends.
        ''' </summary>
        <Extension()>
        Public Function IndexOfAll(ByVal bytes As Byte(), ByVal pattern As Byte(), ByVal startIndex As Integer) As List(Of Integer)

            Dim positions As List(Of Integer) = New List(Of Integer)
            Dim length As Integer = bytes.Length
            Dim i As Integer = Array.IndexOf(bytes, pattern(0), startIndex)

            While (i >= 0 AndAlso i <= (length - pattern.Length))

                Dim temp(pattern.Length - 1) As Byte
                Buffer.BlockCopy(bytes, i, temp, 0, pattern.Length)

                If temp.IsEqual(pattern) Then
                    positions.Add(i)
                End If

                ' Moving on by one, not by the pattern length, is what lets overlapping matches be
                ' found.
                i = Array.IndexOf(bytes, pattern(0), (i + 1))

            End While

            Return positions

        End Function

        ''' <summary>
        ''' Compares contents byte by byte. An empty or Nothing side gives False, even when both
        ''' sides are empty.
        ''' </summary>
        <Extension()>
        Public Function IsEqual(thisBuffer As Byte(), buffer As Byte()) As Boolean

            If thisBuffer.IsNullOrEmpty OrElse buffer.IsNullOrEmpty Then
                Return False

            ElseIf thisBuffer.Length <> buffer.Length Then
                Return False

            End If

            For i As Integer = 0 To thisBuffer.Length - 1

                If thisBuffer(i) <> buffer(i) Then
                    Return False
                End If

            Next

            Return True

        End Function

        ''' <summary>
        ''' True when the bytes in byteArray appear in buffer starting at startIndex. ParamArray
        ''' lets callers pass the expected bytes inline, as in buffer.IsMatch(4, &amp;H50,
        ''' &amp;H4B). A run that would end past the buffer gives False instead of an index error.
        ''' </summary>
        <Extension()>
        Public Function IsMatch(buffer As Byte(), startIndex As Integer, ParamArray byteArray As Byte()) As Boolean

            If buffer.IsNullOrEmpty OrElse byteArray.IsNullOrEmpty Then
                Return False

            ElseIf (startIndex + byteArray.Length) > buffer.Length Then
                Return False

            End If

            For i As Integer = 0 To byteArray.Count - 1

                If buffer(i + startIndex) <> byteArray(i) Then
                    Return False
                End If

            Next

            Return True

        End Function

        <Extension()>
        Public Function IsNullOrEmpty(buffer As Byte()) As Boolean

            If buffer Is Nothing OrElse buffer.Length = 0 Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Copies length elements from startIndex into a new array. No range checks are done here,
        ''' so a range outside data makes Array.Copy throw.
        ''' </summary>
        <Extension()>
        Public Function SubArray(Of T)(data As T(), startIndex As Integer, length As Integer) As T()

            Dim result As T() = New T(length - 1) {}

            Array.Copy(data, startIndex, result, 0, length)

            Return result

        End Function

        <Extension()>
        Public Function ToByteString(inbuffer As Byte()) As String

            Return System.BitConverter.ToString(inbuffer)

        End Function

        ''' <summary>
        ''' The stream uses inBuffer directly as its store, so writes through it change the array,
        ''' and the stream can't grow past the array's size.
        ''' </summary>
        <Extension()>
        Public Function ToMemoryStream(inBuffer As Byte()) As MemoryStream

            Return New MemoryStream(inBuffer)

        End Function

        <Extension()>
        Public Function ToMemoryStream(inBuffer As Byte(), index As Integer, count As Integer) As MemoryStream

            Return New MemoryStream(inBuffer, index, count)

        End Function

        ''' <summary>
        ''' Returns the first length bytes in a new array. A length above the buffer's size returns
        ''' the original array itself, a length equal to it still makes a copy, and a length of 0
        ''' gives an empty array.
        ''' </summary>
        <Extension()>
        Public Function Truncate(inBuffer As Byte(), length As Integer) As Byte()

            '__ Determine what if any truncation needs to occur

            If inBuffer.IsNullOrEmpty Then
                Return Nothing

            ElseIf length < 0 Then
                Return Nothing

            ElseIf length > inBuffer.Length Then
                Return inBuffer

            End If

            '__ Truncate and return the buffer

            Dim result As Byte() = New Byte(length - 1) {}

            Array.Copy(inBuffer, result, length)

            Return result

        End Function

    End Module

End Namespace
