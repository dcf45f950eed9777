' Extends BinaryReader with readers for strings in a chosen code page or UTF-16, big-endian
' integers and floating-point values, and variable-length integers stored in 7-bit groups, plus
' helpers that move or test the position. Most string readers scan forward to find where the text
' ends, seek back by the bytes consumed and read them again in one call, so the stream must
' support Seek, Position and Length. A call normally leaves the reader just past the bytes used.
' ReverseFillBuffer and GetVarIntStartOffset instead leave it at the start of the bytes they
' found, so ReadVarInt can follow GetVarIntStartOffset directly.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports RENLAVO.Utilities.z

Namespace Extensions

    <HideModuleName>
    Partial Public Module BinaryReaderExtension

        ''' <summary>
        ''' True when count more bytes fit before the end; zero is always readable, and negative
        ''' counts are refused.
        ''' </summary>
        <Extension()>
        Public Function CanRead(br As BinaryReader, count As Integer) As Boolean

            If count < 0 _
            Then Return False

            Return (br.BaseStream.Position + count <= br.BaseStream.Length)

        End Function

        <Extension()>
        Public Function ReadNullTerminatedAnsiString(br As BinaryReader, codePage As Integer) As String

            ' Needs at least one byte left, since the first ReadByte throws EndOfStreamException
            ' at the end of the stream.
            Dim StartPos As Long = br.BaseStream.Position
            Dim EndPos As Long = br.BaseStream.Length

            ' The scan consumes the zero, so len includes it. Example: 'A','B',0 gives len 3, two
            ' bytes are decoded as AB, and the reader ends after the zero.
            Do While (br.ReadByte() <> 0) AndAlso (br.BaseStream.Position <> EndPos)
                ' keep going until a null or end of stream
            Loop

            Dim len As Integer = CInt(br.BaseStream.Position - StartPos)
            ' Seeking back and rereading gets all the bytes in one Read instead of collecting them
            ' during the scan.
            br.BaseStream.Seek(-len, SeekOrigin.Current)

            Dim buffer(0 To len - 1) As Byte
            br.Read(buffer, 0, len)

            ' len - 1 leaves out the last byte read, which is the zero terminator when one was
            ' found.
            Return System.Text.Encoding.GetEncoding(codePage).GetString(buffer, 0, len - 1)

        End Function

        <Extension()>
        Public Function ReadNullTerminatedAnsiString(br As BinaryReader, codePage As Integer, maxLen As Integer) As String

            Dim StartPos As Long = br.BaseStream.Position
            Dim EndPos As Long = br.BaseStream.Length
            Dim Count As Integer

            Do While True
                Dim B As Byte = br.ReadByte()
                Count += 1

                ' Count includes the byte just read, and the terminator test runs before the limit
                ' test, so maxLen bounds the characters before the zero. With maxLen 2, 'A','B',0
                ' returns AB, while 'A','B','C',0 returns Nothing after three bytes.
                If B = 0 _
                OrElse br.BaseStream.Position = EndPos _
                Then Exit Do

                ' Returning Nothing here does not seek back, so the reader stays maxLen + 1 bytes
                ' past where it started.
                If Count > maxLen _
                Then Return Nothing

            Loop

            br.BaseStream.Seek(-Count, SeekOrigin.Current)

            Dim Buffer(0 To Count - 1) As Byte
            br.Read(Buffer, 0, Count)

            Return System.Text.Encoding.GetEncoding(codePage).GetString(Buffer, 0, Count - 1)

        End Function

        <Extension()>
        Public Function ReadAnsiString(br As BinaryReader, count As Integer, codePage As Integer) As String

            Dim data(0 To count) As Byte
            Dim StartPos As Long = br.BaseStream.Position
            Dim EndPos As Long = br.BaseStream.Length

            ' count is cut to the bytes that remain, so a short stream gives a shorter string
            ' instead of an exception; zero bytes inside are kept as characters.
            If StartPos + count > EndPos _
            Then count = CInt(EndPos - StartPos)

            data = br.ReadBytes(count)

            Return Text.Encoding.GetEncoding(codePage).GetString(data)

        End Function

        <Extension()>
        Public Function ReadNullTerminatedUnicodeString(br As BinaryReader) As String

            Dim b1, b2 As Byte
            Dim count As Integer
            Dim StartPos As Long = br.BaseStream.Position
            Dim EndPos As Long = br.BaseStream.Length

            Do While True

                ' Stops when fewer than two bytes are left, so an odd trailing byte is never read.
                If EndPos - br.BaseStream.Position < 2 _
                Then Exit Do

                b1 = br.ReadByte()
                b2 = br.ReadByte()

                ' Pairs are aligned to the start position, so a zero pair that straddles two
                ' characters does not count as a terminator.
                If b1 = 0 AndAlso b2 = 0 _
                Then Exit Do

            Loop

            ' count includes the two terminator bytes. Example: 41 00 42 00 00 00 gives count 6,
            ' the last two bytes are left out when decoding, and the result is AB.
            count = CInt(br.BaseStream.Position - StartPos)

            ' count is zero only when fewer than two bytes were left at the start.
            If count = 0 _
            Then Return String.Empty

            br.BaseStream.Seek(-count, SeekOrigin.Current)

            Dim buffer(0 To count - 1) As Byte
            br.Read(buffer, 0, count)

            Return Text.Encoding.Unicode.GetString(buffer, 0, count - 2)

        End Function

        <Extension()>
        Public Function ReadUnicodeStringWithMaxLength(br As BinaryReader, maxByteLength As Integer) As String

            Dim s As String = String.Empty

            Dim b1, b2 As Byte
            Dim StartPos As Long = br.BaseStream.Position
            Dim EndPos As Long = br.BaseStream.Length
            Dim count As Integer

            ' The test sits at the bottom of the loop, so at least one character is read even when
            ' maxByteLength is zero or less. Reading ends once maxByteLength bytes are counted,
            ' terminator included.
            Do

                If EndPos - br.BaseStream.Position < 2 _
                Then Exit Do

                b1 = br.ReadByte()
                b2 = br.ReadByte()
                count += 2

                If b1 = 0 AndAlso b2 = 0 _
                Then Exit Do

            Loop While count < maxByteLength

            count = CInt(br.BaseStream.Position - StartPos)

            If count = 0 _
            Then Return String.Empty

            br.BaseStream.Seek(-count, SeekOrigin.Current)

            Dim Buffer(0 To count - 1) As Byte
            br.Read(Buffer, 0, count)

            ' Only a trailing zero pair is stripped. Example: maxByteLength 4 with 41 00 42 00 43
            ' 00 stops after four bytes, the last pair is 42 00, AB is returned whole and the
            ' reader sits before 43.
            If Buffer(count - 1) = 0 AndAlso Buffer(count - 2) = 0 Then
                s = System.Text.Encoding.Unicode.GetString(Buffer, 0, count - 2)
            Else
                s = System.Text.Encoding.Unicode.GetString(Buffer)
            End If

            Return s

        End Function

        <Extension()>
        Public Function ReadUnicodeString(br As BinaryReader, count As Integer) As String

            Dim data(0 To count) As Byte
            Dim StartPos As Long = br.BaseStream.Position
            Dim EndPos As Long = br.BaseStream.Length

            ' Same clamp as ReadAnsiString; count is a byte count, not a character count, and the
            ' bytes are decoded as little-endian UTF-16.
            If StartPos + count > EndPos _
            Then count = CInt(EndPos - StartPos)

            data = br.ReadBytes(count)

            Return Text.Encoding.Unicode.GetString(data)

        End Function

        <Extension()>
        Public Function ReadUnicodeStringBE(br As BinaryReader, count As Integer) As String

            Dim data(0 To count - 1) As Byte
            Dim StartPos As Long = br.BaseStream.Position
            Dim EndPos As Long = br.BaseStream.Length

            ' The byte count is clamped the same way, and the bytes are decoded as big-endian
            ' UTF-16.
            If StartPos + count > EndPos _
            Then count = CInt(EndPos - StartPos)

            data = br.ReadBytes(count)

            Return Text.Encoding.BigEndianUnicode.GetString(data)

        End Function

        <Extension()>
        Public Function ReadString(br As BinaryReader, codePage As Integer, count As Integer, actualLength As Integer) As String

            Dim I As Integer = 0
            Dim s As String = String.Empty
            Dim buffer(0 To count * 2) As Byte
            Dim Cmp As EnumComponents
            Dim CheckForEos As Boolean

            ' actualLength picks the mode. A value of 0 reads up to count bytes, starting as
            ' code-page text and watching for a terminator. A value equal to count reads count
            ' bytes without a terminator test and decodes them with the code page, since only
            ' Combined decodes as UTF-16. A value greater than count reads actualLength bytes as
            ' UTF-16.
            Select Case actualLength

                Case 0
                    actualLength = count
                    Cmp = EnumComponents.Ansi
                    CheckForEos = True

                Case count
                    Cmp = EnumComponents.Unicode
                    CheckForEos = False

                Case Is > count
                    Cmp = EnumComponents.Combined
                    CheckForEos = False

            End Select

            Do While I < actualLength

                buffer(I) = br.ReadByte()

                ' A zero at an odd index is taken as the high byte of a UTF-16 character, so the
                ' length grows to count * 2. Example: count 4 with 41 00 42 00 00 00 switches at
                ' index 1, stops at the zero at index 4 and decodes eight bytes to AB plus zeros.
                If Cmp = EnumComponents.Ansi AndAlso I Mod 2 = 1 AndAlso buffer(I) = 0 Then
                    actualLength = count * 2
                    Cmp = EnumComponents.Combined
                End If

                ' Only mode 0 looks for a terminator: any zero while ANSI, and after the switch a
                ' zero at an even index. It stops reading and leaves the rest of the buffer zero.
                If CheckForEos _
                AndAlso buffer(I) = 0 _
                AndAlso (
                Cmp = EnumComponents.Ansi _
                OrElse (Cmp = EnumComponents.Combined AndAlso I Mod 2 = 0)
                ) _
                Then Exit Do

                I += 1

            Loop

            If Cmp = EnumComponents.Combined Then
                s = Text.Encoding.Unicode.GetString(buffer, 0, actualLength)
            Else
                s = Text.Encoding.GetEncoding(codePage).GetString(buffer, 0, actualLength)
            End If

            ' Everything from the first zero character on is cut, which removes both the
            ' terminator and the unread zero-filled tail of the buffer.
            I = s.IndexOf(Convert.ToChar(0))

            If I >= 0 _
            Then s = s.Remove(I)

            Return s

        End Function

        <Extension()>
        Public Sub Skip(br As BinaryReader, count As Integer)

            ' This is a relative seek, so a negative count moves backward.
            br.BaseStream.Seek(count, SeekOrigin.Current)

        End Sub

        <Extension()>
        Public Function ReadToEnd(br As BinaryReader) As Byte()

            Dim [rem] As Long = br.BaseStream.Length - br.BaseStream.Position
            Dim len As Integer

            ' Returns Nothing, not an empty array, when nothing remains or when the rest would not
            ' fit in one array.
            If [rem] > 0 AndAlso [rem] < Int32.MaxValue Then
                len = CInt([rem])
            Else
                Return Nothing
            End If

            Dim buffer(0 To len - 1) As Byte

            ' Reads through BaseStream directly; the position advances by the bytes the stream
            ' returned.
            br.BaseStream.Read(buffer, 0, buffer.Count)

            Return buffer

        End Function

        ''' <summary>
        ''' Returns bytes read before current position of requested count of bytes, like tail in bash
        ''' </summary>
        ''' <param name="br">Reader</param>
        ''' <param name="count">Requested number of bytes to read</param>
        ''' <returns>Array of bytes</returns>
        <Extension()>
        Public Function ReverseFillBuffer(br As BinaryReader, count As Integer) As Byte()

            If count < 0 _
            Then Throw New ArgumentOutOfRangeException(ik(1784665751), ik(1784665752))

            Dim startPos As Long

            If count = 0 _
            Then Return New Byte() {}

            Dim bytes As Byte()

            ' The window ends at, and includes, the byte at the current position. Example:
            ' position 10 with count 4 reads bytes 7 to 10; at position 2 the window would start
            ' before 0, so bytes 0 to 2 are returned.
            If br.BaseStream.Position - (count - 1) > -1 Then
                startPos = br.BaseStream.Position - (count - 1)
                br.BaseStream.Seek(startPos, SeekOrigin.Begin)
                bytes = br.ReadBytes(count)
            Else
                Dim readCount As Long = br.BaseStream.Position
                startPos = 0
                br.BaseStream.Seek(0, SeekOrigin.Begin)

                bytes = br.ReadBytes(CInt(readCount + 1))
            End If

            ' The reader is left at the first byte of the window, not after it, so the next
            ' forward read starts there.
            br.BaseStream.Seek(startPos, SeekOrigin.Begin)

            Return bytes

        End Function

        <Extension()>
        Public Function ReadInt16BE(br As BinaryReader) As Short

            ' BinaryReader reads little-endian, and on a little-endian host HostToNetworkOrder
            ' reverses the bytes, giving the big-endian value.
            Return Net.IPAddress.HostToNetworkOrder(br.ReadInt16)

        End Function

        <Extension()>
        Public Function ReadInt24BE(br As BinaryReader) As Int32

            Dim b(2) As Byte

            b = br.ReadBytes(3)

            ' Needs three bytes left. The result is never negative, so FF FF FF gives 16777215
            ' rather than -1.
            Return ((CInt(b(0)) << 16) Or (CInt(b(1)) << 8) Or b(2))

        End Function

        <Extension()>
        Public Function ReadInt48BE(br As BinaryReader) As Int64

            Dim b(5) As Byte

            b = br.ReadBytes(6)

            ' The six bytes are assembled in a ULong, so the result lies between 0 and 2^48 - 1.
            Return CLng((CULng(b(0)) << 40) Or (CULng(b(1)) << 32) Or (CULng(b(2)) << 24) Or (CULng(b(3)) << 16) Or (CULng(b(4)) << 8) Or b(5))

        End Function

        <Extension()>
        Public Function ReadInt32BE(br As BinaryReader) As Int32

            Return Net.IPAddress.HostToNetworkOrder(br.ReadInt32)

        End Function

        <Extension()>
        Public Function ReadInt64BE(br As BinaryReader) As Int64

            Return Net.IPAddress.HostToNetworkOrder(br.ReadInt64)

        End Function

        <Extension()>
        Public Function ReadUInt16BE(br As BinaryReader) As UInt16

            Dim h As UInt16 = br.ReadUInt16

            ' Swaps the two bytes of the little-endian value: 12 34 in the stream reads as &H3412
            ' and becomes &H1234.
            Return CUShort(&HFF And (h >> 8)) Or CUShort(&HFF00 And (h << 8))

        End Function

        <Extension()>
        Public Function ReadUInt24BE(br As BinaryReader) As UInt32

            Dim b(2) As Byte

            b = br.ReadBytes(3)

            ' Same assembly as ReadInt24BE, returned unsigned.
            Return CUInt((CInt(b(0)) << 16) Or (CInt(b(1)) << 8) Or b(2))

        End Function

        <Extension()>
        Public Function ReadUInt32BE(br As BinaryReader) As UInt32

            Dim h As UInt32 = br.ReadUInt32

            ' And binds tighter than Or, so each term moves one byte to its mirrored place: 12 34
            ' 56 78 reads as &H78563412 and becomes &H12345678.
            Return &HFFUI And (h >> 24) Or ((&HFFUI << 8) And (h >> 8)) Or ((&HFFUI << 16) And (h << 8)) Or ((&HFFUI << 24) And (h << 24))

        End Function

        <Extension()>
        Public Function ReadUInt64BE(br As BinaryReader) As UInt64

            Dim h As UInt64 = br.ReadUInt64

            ' The same mirrored-byte swap as ReadUInt32BE, across eight bytes.
            Return &HFFUL And (h >> 56) Or ((&HFFUL << 8) And (h >> 40)) Or ((&HFFUL << 16) And (h >> 24)) Or ((&HFFUL << 24) And (h >> 8)) Or ((&HFFUL << 32) And (h << 8)) Or ((&HFFUL << 40) And (h << 24)) Or ((&HFFUL << 48) And (h << 40)) Or ((&HFFUL << 56) And (h << 56))

        End Function

        <Extension()>
        Public Function ReadSingleBE(br As BinaryReader) As Single

            Dim b(3) As Byte

            ' The bytes are stored in reverse before calling BitConverter, which uses the host's
            ' order, so a big-endian value decodes correctly on a little-endian host.
            b(3) = br.ReadByte
            b(2) = br.ReadByte
            b(1) = br.ReadByte
            b(0) = br.ReadByte

            Return System.BitConverter.ToSingle(b, 0)

        End Function

        <Extension()>
        Public Function ReadDoubleBE(br As BinaryReader) As Double

            Dim b(7) As Byte

            b(7) = br.ReadByte
            b(6) = br.ReadByte
            b(5) = br.ReadByte
            b(4) = br.ReadByte
            b(3) = br.ReadByte
            b(2) = br.ReadByte
            b(1) = br.ReadByte
            b(0) = br.ReadByte

            Return System.BitConverter.ToDouble(b, 0)

        End Function

        <Extension()>
        Public Function ReadSizedUIntBE(ByVal br As BinaryReader, count As Integer) As UInt64

            ' Only sizes of 1 to 8 bytes are accepted. Example: count 3 with 01 02 03 shifts in
            ' one byte at a time to give &H010203 = 66051.
            Select Case count

                Case 1
                    Return CULng(br.ReadByte())

                Case 2
                    Return CULng(br.ReadUInt16BE())

                Case 3, 5, 6, 7

                    Dim result As UInt64

                    For I As Integer = 0 To count - 1
                        result = (result << 8) + br.ReadByte()
                    Next

                    Return result

                Case 4
                    Return CULng(br.ReadUInt32BE())

                Case 8
                    Return br.ReadUInt64BE()

                Case Else
                    Throw New ArgumentOutOfRangeException(ik(1784665784))

            End Select

        End Function

        <Extension()>
        Public Function GetVarIntStartOffset(br As BinaryReader, lastByteOffset As Long) As Long

            ' lastByteOffset marks the final byte of a base-128 value of the kind ReadVarInt
            ' reads; -1 means the offset lies outside the stream.
            If lastByteOffset < 0 OrElse lastByteOffset >= br.BaseStream.Length Then
                Return -1
            End If

            Dim count As Integer
            Dim bytes() As Byte

            ' At most eight bytes ending at lastByteOffset are read, and fewer near the start of
            ' the stream, which caps the length of value that can be found.
            If lastByteOffset - 7 > -1 Then
                br.BaseStream.Seek(lastByteOffset - 7, SeekOrigin.Begin)
                bytes = br.ReadBytes(8)
            Else
                br.BaseStream.Seek(0, SeekOrigin.Begin)
                bytes = br.ReadBytes(CInt(lastByteOffset + 1))
            End If

            Dim I As Integer = bytes.Length - 1

            Do While I >= 0
                If count = 0 Then
                    ' The final byte must have its high bit clear, or it cannot end a value and -1
                    ' is returned. Walking back, bytes with the high bit set are counted as part
                    ' of the value, and the first clear one belongs to the previous value and
                    ' stops the walk.
                    If bytes(I) <= &H7FUI Then
                        count += 1
                        I -= 1
                        Continue Do
                    Else
                        Return -1
                    End If
                End If

                If bytes(I) < &H80UI Then
                    Exit Do
                Else
                    count += 1
                End If

                I -= 1
            Loop

            ' Example: bytes 00 85 01 ending at offset 7 count 01 and 85, then stop at 00, giving
            ' offset 6. The reader is moved there, and ReadVarInt then returns 5 + 1 * 128 = 133.
            Dim offset As Long = lastByteOffset - count + 1
            br.BaseStream.Seek(offset, SeekOrigin.Begin)

            Return offset

        End Function

        <Extension()>
        Public Function ReadVarInt(br As BinaryReader) As Integer

            Dim result As Integer
            Dim b As Byte
            Dim count As Integer

            Do
                b = br.ReadByte()
                ' Each byte adds its low seven bits, the first byte lowest, and a clear high bit
                ' ends the value. Example: 85 01 gives 5 + (1 << 7) = 133. No limit is set on the
                ' number of bytes.
                result += CInt(b And &H7FUI) << (7 * count)

                If (b And &H80UI) = 0 _
                Then Exit Do

                count += 1
            Loop

            Return result

        End Function

        <Extension()>
        Public Function ReadVarLong(br As BinaryReader) As Long

            Dim result As Long
            Dim b As Byte
            Dim count As Integer

            Do
                b = br.ReadByte()
                ' Same decoding as ReadVarInt, accumulated in a Long.
                result += CLng(b And &H7FUI) << (7 * count)

                If (b And &H80UI) = 0 _
                Then Exit Do

                count += 1
            Loop

            Return result

        End Function

        <Extension()>
        Public Function ReadVarUIntBE(br As BinaryReader) As UInt64

            Dim count As Integer
            Dim b As Byte
            Dim result As UInt64

            Do
                count += 1
                b = br.ReadByte()

                ' Groups run from high to low, seven bits per byte. An eighth continuation byte
                ' shifts by eight, so a ninth byte adds all eight of its bits, for at most 7 * 8 +
                ' 8 = 64 bits. Example: 82 2C gives (2 << 7) + 44 = 300.
                If count = 9 Then result += b : Exit Do

                If (b And &H80UI) <> 0 Then

                    If count = 8 _
                    Then result = (result + (b And &H7FUI)) << 8 _
                    Else result = (result + (b And &H7FUI)) << 7

                Else

                    result += b And &H7FUI

                End If

            Loop While (b And &H80UI) <> 0

            Return result

        End Function

        <Extension()>
        Public Function ReadVarIntBE(br As BinaryReader) As Long

            Dim count As Integer
            Dim b As Byte
            Dim result As Long

            Do

                count += 1
                b = br.ReadByte()

                ' Same decoding as ReadVarUIntBE into a signed Long, so a nine-byte value whose
                ' top bit is set comes out negative.
                If count = 9 Then result += b : Exit Do

                If (b And &H80UI) <> 0 Then

                    If count = 8 _
                    Then result = (result + (b And &H7FUI)) << 8 _
                    Else result = (result + (b And &H7FUI)) << 7

                Else

                    result += b And &H7FUI

                End If

            Loop While (b And &H80UI) <> 0

            Return result

        End Function

    End Module

End Namespace
