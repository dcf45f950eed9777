' Static helpers that turn byte arrays into strings (UTF-16 in either byte order, UTF-8 or any
' code page), parse and produce hexadecimal text, reverse byte order, and pack smaller unsigned
' integers into larger ones. Every method is Shared and stands alone, except that ToByteArray
' relies on IsHexString to reject bad input before it parses. ToString(Byte()) produces the
' dash-free hex text that ToByteArray reads back. Most decoding methods remove NUL padding, either
' by trimming both ends or by cutting at the first NUL.
Imports System.Net
Imports RENLAVO.Utilities.Extensions

Public Class BitConverter
  Public Shared Function ToUnicodeString(ByVal value As Byte()) As String
    If value.IsNullOrEmpty Then Return String.Empty

    Dim returnedValue As String
    returnedValue = System.Text.Encoding.Unicode.GetString(value)
    If String.IsNullOrEmpty(returnedValue) Then Return String.Empty

    ' Trims NUL characters from both ends, so a zero-padded fixed-length field such as bytes 41 00
    ' 42 00 00 00 returns "AB".
    Return returnedValue.Trim(Convert.ToChar(0))
  End Function

  Public Shared Function ToUnicodeStringBE(ByVal value As Byte()) As String
    If value.IsNullOrEmpty Then Return String.Empty

    ' Big-endian UTF-16 that emits no byte order mark and replaces invalid bytes instead of
    ' throwing; the same NUL trimming as ToUnicodeString follows.
    Dim unicodeBE As New System.Text.UnicodeEncoding(True, False, False)
    Dim result As String
    result = unicodeBE.GetString(value)

    If String.IsNullOrEmpty(result) Then Return String.Empty
    Return result.Trim(Convert.ToChar(0))
  End Function

  Public Shared Function ToByteArray(ByVal hexString As String) As Byte()
    Try
      If String.IsNullOrEmpty(hexString) Then Return Nothing
      ' Only 0-9 and A-F in either case pass, so a "0x" prefix, spaces or dashes make the result
      ' Nothing instead of throwing.
      If Not IsHexString(hexString) Then Return Nothing

      ' An odd digit count is padded on the left, so "ABC" becomes "0ABC" and yields {&H0A, &HBC};
      ' the value is kept, not shifted.
      If hexString.Length Mod 2 <> 0 Then
        hexString = "0" & hexString
      End If

      Dim i As Integer, strLength As Integer
      strLength = hexString.Length

      Dim result() As Byte
      ReDim result(((strLength \ 2) - 1))

      For i = 0 To strLength - 1 Step 2
        result(i \ 2) = Convert.ToByte(hexString.Substring(i, 2), 16)
      Next

      Return result
    Catch
      Return Nothing
    End Try
  End Function

  Public Shared Function PadToBits(ByVal hexString As String, ByVal bitCount As Integer, Optional ByVal isLittleEndian As Boolean = True) As String
    Dim zeroCount As Integer
    ' The target length is bitCount \ 4 hex digits; for "AB" and 16 bits zeroCount is 2, giving
    ' "AB00" when little-endian and "00AB" otherwise. A string already longer than the target
    ' gives a negative count, which New String rejects with an exception.
    zeroCount = (bitCount \ 4) - hexString.Length

    If isLittleEndian Then
      hexString = hexString & New String("0"c, zeroCount)
    Else
      hexString = New String("0"c, zeroCount) & hexString
    End If

    Return hexString
  End Function

  Public Shared Function IsHexString(ByVal hexString As String) As Boolean
    If String.IsNullOrEmpty(hexString) Then Return False

    ' Upper-casing first lets a single A-F range also accept lower-case digits.
    hexString = hexString.ToUpperInvariant

    For Each [char] In hexString
      Select Case Convert.ToInt32([char])
        Case Convert.ToInt32("0"c) To Convert.ToInt32("9"c),
           Convert.ToInt32("A"c) To Convert.ToInt32("F"c) ' do nothing
        Case Else
          Return False
      End Select
    Next

    Return True
  End Function

  Public Shared Function IsNumeric(ByVal numericString As String) As Boolean
    If String.IsNullOrEmpty(numericString) Then Return False

    ' Only the character set is checked, not position or count, so "1,2-3.." passes; it does not
    ' confirm that the string parses as a number.
    For Each [char] In numericString
      Select Case Convert.ToInt32([char])
        Case Convert.ToInt32("0"c) To Convert.ToInt32("9"c), ' Numerals
           Convert.ToInt32(","c), ' Comma
           Convert.ToInt32("-"c), ' Sign
           Convert.ToInt32("."c) ' Decimal separator
        Case Else
          Return False
      End Select
    Next

    Return True
  End Function

  Public Shared Function SwapNibbles(ByVal value As Byte) As Byte
    ' The low nibble moves up and the high nibble moves down, so &HAB becomes &HBA.
    Return CByte((value And &HF) << 4 Or (value And &HF0) >> 4)
  End Function

  Public Shared Function ToByte(ByVal hexString As String) As Byte
    Dim b As Byte

    ' HexNumber accepts hex digits with surrounding white space but no "0x" prefix; if parsing
    ' fails the function ends without Return and so yields the type's default, 0.
    If Byte.TryParse(hexString, Globalization.NumberStyles.HexNumber, Nothing, b) Then
      Return b
    End If
  End Function

  Public Shared Function ToSByte(ByVal hexString As String) As SByte
    Dim sb As SByte

    ' Hex text is read as a two's-complement bit pattern, so "FF" gives -1 rather than failing.
    If SByte.TryParse(hexString, Globalization.NumberStyles.HexNumber, Nothing, sb) Then
      Return sb
    End If
  End Function

  Public Shared Function ToInt16(ByVal hexString As String) As Int16
    Dim i As Int16

    If Int16.TryParse(hexString, Globalization.NumberStyles.HexNumber, Nothing, i) Then
      Return i
    End If
  End Function

  Public Shared Function ToInt32(ByVal hexString As String) As Int32
    Dim i As Int32

    If Int32.TryParse(hexString, Globalization.NumberStyles.HexNumber, Nothing, i) Then
      Return i
    End If
  End Function

  Public Shared Function ToInt64(ByVal hexString As String) As Int64
    Dim i As Int64

    If Int64.TryParse(hexString, Globalization.NumberStyles.HexNumber, Nothing, i) Then
      Return i
    End If
  End Function

  Public Shared Function ToUInt32(ByVal hexString As String) As UInt32
    Dim i As UInt32

    If UInt32.TryParse(hexString, Globalization.NumberStyles.HexNumber, Nothing, i) Then
      Return i
    End If
  End Function

  Public Shared Function ToUInt64(ByVal hexString As String) As UInt64
    Dim i As UInt64

    If UInt64.TryParse(hexString, Globalization.NumberStyles.HexNumber, Nothing, i) Then
      Return i
    End If
  End Function

  Public Shared Function GetByteLengthFromString(ByVal value As String, ByVal encoding As Text.Encoding) As Integer
    If String.IsNullOrEmpty(value) Then
      Return 0
    End If

    ' Null or empty strings return 0 without touching the encoding; otherwise the count is what
    ' that encoding would write, with no terminator added.
    Return encoding.GetByteCount(value)
  End Function

  Public Shared Function ToUTF8String(ByVal value As Byte()) As String
    Dim result As String = System.Text.Encoding.UTF8.GetString(value)

    ' Cuts at the first NUL rather than trimming, so the bytes for "AB", a zero, then "CD" return
    ' "AB" and everything after the terminator is dropped.
    If result.Contains(Convert.ToChar(0)) Then
      Dim idx As Integer
      idx = result.IndexOf(Convert.ToChar(0))
      Return result.Substring(0, idx)
    End If

    Return result
  End Function

  Public Shared Function ToUnicodeString(ByVal value As Byte(), startIndex As Integer, length As Integer) As String
    ' Unlike the one-argument overload, this decodes the given range as is, with no empty check
    ' and no NUL trimming.
    Return System.Text.Encoding.Unicode.GetString(value, startIndex, length)
  End Function

  Public Shared Function ToAnsiString(ByVal value As Byte(), codePage As Integer) As String
    If value.IsNullOrEmpty() Then Return String.Empty

    Dim returnedValue As String
    returnedValue = System.Text.Encoding.GetEncoding(codePage).GetString(value)
    If String.IsNullOrEmpty(returnedValue) Then Return String.Empty

    Return returnedValue.Trim(Convert.ToChar(0))
  End Function

  Public Shared Function ToAnsiString(ByVal value As Byte(), count As Integer, codePage As Integer) As String
    If value.IsNullOrEmpty() Then Return String.Empty

    ' A count larger than the array is clamped to its length, so callers can pass a fixed field
    ' size for a shorter buffer.
    If count > value.Length Then count = value.Length

    Dim returnedValue As String
    returnedValue = System.Text.Encoding.GetEncoding(codePage).GetString(value, 0, count)
    If String.IsNullOrEmpty(returnedValue) Then Return String.Empty

    Return returnedValue.Trim(Convert.ToChar(0))
  End Function

  Public Shared Function SwapEndian(ByVal value As Int16) As Int16
    ' IPAddress.HostToNetworkOrder converts to big-endian, so these three signed overloads reverse
    ' the bytes only on a little-endian host and return the value unchanged on a big-endian one.
    Return IPAddress.HostToNetworkOrder(value)
  End Function

  Public Shared Function SwapEndian(ByVal value As Int32) As Int32
    Return IPAddress.HostToNetworkOrder(value)
  End Function

  Public Shared Function SwapEndian(ByVal value As Int64) As Int64
    Return IPAddress.HostToNetworkOrder(value)
  End Function

  Public Shared Function SwapEndian(ByVal value As UInt16) As UInt16
    ' Shifts bind tighter than And, so each term isolates one byte at its new position: &H1234
    ' becomes &H3412.
    Return (&HFF And value >> 8) Or
           (&HFF00 And value << 8)
  End Function

  Public Shared Function SwapEndian(ByVal value As UInt32) As UInt32
    Return (&HFF And value >> 24) Or
           (&HFF00 And value >> 8) Or
           (&HFF0000 And value << 8) Or
           (&HFF000000 And value << 24)
  End Function

  Public Shared Function SwapEndian(ByVal value As UInt64) As UInt64
    ' Each byte moves to its mirror position, byte 0 to byte 7 and so on, the same pattern as the
    ' 32-bit overload widened to eight terms.
    Return (&HFFUL And value >> 56) Or
           (&HFF00UL And value >> 40) Or
           (&HFF0000UL And value >> 24) Or
           (&HFF000000UL And value >> 8) Or
           (&HFF00000000UL And value << 8) Or
           (&HFF0000000000UL And value << 24) Or
           (&HFF000000000000UL And value << 40) Or
           (&HFF00000000000000UL And value << 56)
  End Function

  Public Shared Function SwapEndian(ByVal buffer() As Byte) As Byte()
    ' Returns a reversed copy and leaves the input untouched; an empty array gives lastIndex -1
    ' and an empty result.
    Dim lastIndex As Integer = buffer.Length - 1

    Dim result(lastIndex) As Byte
    For i = 0 To lastIndex
      result(i) = buffer(lastIndex - i)
    Next
    Return result
  End Function

  Public Shared Function FillArray(ByVal value As Byte, ByVal count As Integer) As Byte()
    Dim retVal As Byte()

    ' ReDim takes the upper bound, hence count - 1; a count of 0 yields an empty array.
    ReDim retVal(count - 1)

    For i = 0 To count - 1
      retVal(i) = value
    Next

    Return retVal
  End Function

  Public Shared Function ToInt64(ByVal lowPart As UInt32, ByVal hiPart As UInt32) As Int64
    Dim retVal As Int64
    ' The high half is widened to Long before shifting so its bits are kept: lowPart 1 and hiPart
    ' 2 give &H200000001, which is 8589934593.
    retVal += CLng(hiPart) << 32
    retVal += lowPart

    Return retVal
  End Function

  Public Shared Function ToUInt64(ByVal p1 As UInt16, ByVal p2 As UInt16, ByVal p3 As UInt16, ByVal p4 As UInt16) As UInt64
    Dim retVal As UInt64

    ' p1 is the most significant word: 1, 2, 3, 4 give &H0001000200030004.
    retVal += CULng(p1) << 48
    retVal += CULng(p2) << 32
    retVal += CULng(p3) << 16
    retVal += CULng(p4)

    Return retVal
  End Function

  Public Shared Function ToUInt64(ByVal highPart As UInt32, ByVal lowPart As UInt32) As UInt64
    Dim retVal As UInt64

    ' With a zero high half the result is just lowPart widened; otherwise the halves are joined
    ' with Or.
    If highPart = 0 Then Return lowPart

    retVal = CULng(highPart) << 32
    retVal = retVal Or lowPart
    Return retVal
  End Function

  Public Shared Function ToUInt32(ByVal p1 As UInt16, ByVal p2 As UInt16) As UInt32
    Dim retVal As UInt32

    ' p1 becomes the upper word: &H1234 and &H5678 give &H12345678.
    retVal += CUInt(p1) << 16
    retVal += p2

    Return retVal
  End Function

  Public Shared Function ToString(ByVal buffer As Byte()) As String
    If buffer Is Nothing OrElse
       buffer.Length = 0 Then

      Return String.Empty

    End If

    ' The class shares its name with System.BitConverter, so the framework type must be fully
    ' qualified. Its "0A-BC" output loses the dashes, giving text that ToByteArray can read back.
    Return System.BitConverter.ToString(buffer).Replace("-", String.Empty)
  End Function
End Class
