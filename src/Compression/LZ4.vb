' Decodes LZ4 block data from a source array into a caller-supplied destination array, in two
' variants that differ in whether a match starts with 4-byte or 8-byte copies. Each sequence is a
' token, a run of literals copied straight from the source, a 16-bit little-endian back-offset,
' and a match copied from earlier output. The private helpers do the literal copies, the
' overlapping match copies and the small-offset adjustments driven by the two tables. Both
' decoders return the number of source bytes consumed, or its negation when the data would write
' outside the destination.
Namespace Compression
Public Class LZ4
  ''' <summary>
  ''' Indexed by the distance op - match after the first four match bytes are copied; subtracting
  ''' the entry spreads a short repeating offset out so that later block copies read only bytes
  ''' already written.
  ''' </summary>
  Private Shared ReadOnly Inc32table() As Int32 = {0, 3, 2, 3, 0, 0, 0, 0}
  Private Shared ReadOnly Dec64table() As Int32 = {0, 0, 0, &HFFFFFFFF, 0, 1, 2, 3}

  Private Shared Function LZ4_READ_LITTLEENDIAN_16(ByVal a() As Byte, ByVal b As Int32) As UInt16
    Return CUShort((a(b) Or (CInt(a(b + 1)) << 8)))
  End Function

  ''' <summary>
  ''' Copies four bytes within one array from index b to index c; callers reach it only once the
  ''' distance is at least 4.
  ''' </summary>
  Private Shared Sub LZ4_COPY_b8(ByVal a() As Byte, ByVal b As Int32, ByVal c As Int32)
    a(c + 3) = a(b + 3)
    a(c + 2) = a(b + 2)
    a(c + 1) = a(b + 1)
    a(c) = a(b)
  End Sub

  Private Shared Sub LZ4_COPY_b8_IM(ByVal a() As Byte, ByVal b As Int32, ByVal c As Int32)
    a(c + 7) = a(b + 7)
    a(c + 6) = a(b + 6)
    a(c + 5) = a(b + 5)
    a(c + 4) = a(b + 4)
    a(c + 3) = a(b + 3)
    a(c + 2) = a(b + 2)
    a(c + 1) = a(b + 1)
    a(c) = a(b)
  End Sub

  ''' <summary>
  ''' Copies f literal bytes between two arrays, using one BlockCopy from 16 bytes up and 8-, 4- and
  ''' 1-byte steps below that.
  ''' </summary>
  Private Shared Sub LZ4_WILDCOPY(ByVal a() As Byte, ByVal b As Int32, ByVal c() As Byte, ByVal e As Int32, ByVal f As Int32)
    If f >= 16 Then
      Buffer.BlockCopy(a, b, c, e, f)
      Return
    End If

    While f >= 8
      c(e) = a(b)
      c(e + 1) = a(b + 1)
      c(e + 2) = a(b + 2)
      c(e + 3) = a(b + 3)
      c(e + 4) = a(b + 4)
      c(e + 5) = a(b + 5)
      c(e + 6) = a(b + 6)
      c(e + 7) = a(b + 7)
      f -= 8
      b += 8
      e += 8
    End While

    While f >= 4
      c(e) = a(b)
      c(e + 1) = a(b + 1)
      c(e + 2) = a(b + 2)
      c(e + 3) = a(b + 3)
      f -= 4
      b += 4
      e += 4
    End While

    While f > 0
      c(e) = a(b)
      b += 1
      e += 1
      f -= 1
    End While
  End Sub

  ''' <summary>
  ''' For 16 or more bytes it returns the count copied; for fewer, the loops count d down to 0 and
  ''' it returns 0, which callers then correct using cpy.
  ''' </summary>
  Private Shared Function LZ4_SECURECOPY(ByVal a() As Byte, ByVal b As Int32, ByVal c() As Byte, ByVal e As Int32, ByVal f As Int32) As Int32
    Dim d As Int32 = f - e

    If d >= 16 Then
      Buffer.BlockCopy(a, b, c, e, d)
      Return d
    End If

    While d >= 4
      c(e) = a(b)
      c(e + 1) = a(b + 1)
      c(e + 2) = a(b + 2)
      c(e + 3) = a(b + 3)
      d -= 4
      b += 4
      e += 4
    End While
    While d > 0
      c(e) = a(b)
      b += 1
      e += 1
      d -= 1
    End While

    Return d
  End Function

  ''' <summary>
  ''' Copies a match from a(b) to a(c) up to index e; the source and destination overlap whenever
  ''' the distance c - b is smaller than the length. Large distances copy in chunks of exactly that
  ''' distance, each chunk lying right after its source, so a repeating pattern grows correctly. The
  ''' remainder is copied forward, so each byte may read one just written. It always returns the
  ''' full length e - c.
  ''' </summary>
  Private Shared Function LZ4_WILDCOPY_RETURN_NUMBER_OF_BYTES_COPIED(ByVal a() As Byte, ByVal b As Int32, ByVal c As Int32, ByVal e As Int32) As Int32
    Dim f As Int32 = c - b
    Dim s As Int32 = e - c
    Dim count As Int32 = s

    If f >= 16 Then
      If f >= s Then
        Buffer.BlockCopy(a, b, a, c, s)

        Return s
      Else
        Do
          Buffer.BlockCopy(a, b, a, c, f)
          b += f
          c += f
          s -= f
        Loop While s >= f
      End If
    End If

    While s >= 4
      a(c) = a(b)
      a(c + 1) = a(b + 1)
      a(c + 2) = a(b + 2)
      a(c + 3) = a(b + 3)
      c += 4
      b += 4
      s -= 4
    End While

    While s > 0
      a(c) = a(b)
      b += 1
      c += 1
      s -= 1
    End While

    Return count
  End Function

  Public Shared Function LZ4_uncompress_safe32(ByVal src() As Byte,
                                               ByVal dst() As Byte,
                                               ByVal src_0 As Int32,
                                               ByVal dst_0 As Int32,
                                               ByVal dst_len As Int32) As Int32
    Const COPYLENGTH As Int32 = 8
    Const LASTLITERALS As Int32 = 5

    Dim dec32table As Int32() = Inc32table
    Dim ip As Int32 = src_0
    Dim op As Int32 = dst_0
    Dim oend As Int32 = op + dst_len

    Dim len As Int32, length As Int32
    Dim cpy As Int32
    Dim safecpy As Int32
    Dim match As Int32

    Dim safeOutput As Int32 = oend - LASTLITERALS
    Dim shortoend As Int32 = oend - COPYLENGTH
    Dim fastoend As Int32 = oend - COPYLENGTH

    While True
      Dim token As Byte

      token = src(ip)
      ip += 1
      ' The high nibble is the literal length; 15 means length bytes follow, each added until one
      ' is below 255, so 15 followed by 255 and 10 gives 280.
      len = token >> 4

      If len = 15 Then
        Dim s As Int32

        s = src(ip)
        ip += 1

        While s = 255
          len += 255
          s = src(ip)
          ip += 1
        End While
        len += s
      End If
      cpy = op + len

      ' Literals that run past shortoend are accepted only as the final run ending exactly at
      ' oend, so dst_len must be the exact decoded size.
      If cpy > shortoend Then ' Error: not enough space for another sequence
        If cpy <> oend Then GoTo OutputError

        LZ4_WILDCOPY(src, ip, dst, op, len)
        ip += len
        Exit While
      End If
      If op < cpy Then
        safecpy = LZ4_SECURECOPY(src, ip, dst, op, cpy)
        ip += safecpy
        op += safecpy
      End If
      ' Whether SECURECOPY returned the full count or 0, these two lines leave op at cpy and ip
      ' just past the literals.
      ip -= (op - cpy)
      op = cpy
      match = cpy - LZ4_READ_LITTLEENDIAN_16(src, ip)
      ip += 2

      ' A match starting before dst_0 would read outside the decoded output, so decoding stops
      ' with a negative result.
      If match < dst_0 Then GoTo OutputError ' Error : offset outside buffers
      ' The low nibble is the match length beyond the minimum of four, extended with 255-valued
      ' bytes the same way as the literal length.
      len = token And 15
      If len = 15 Then
        While src(ip) = 255
          ip = ip + 1
          len += 255

        End While
        len += src(ip)
        ip = ip + 1

      End If
      ' For offsets 1 to 3 the first four bytes are copied one at a time, then the table leaves
      ' the distance at 4, 4 or 6, a multiple of the offset, so the pattern keeps repeating
      ' through later block copies. op is not advanced past the next four bytes written here, so
      ' they are written again later.
      If (op - match) < 4 Then
        'byte to byte
        dst(op + 0) = dst(match + 0)
        dst(op + 1) = dst(match + 1)
        dst(op + 2) = dst(match + 2)
        dst(op + 3) = dst(match + 3)

        op += 4
        match += 4
        match -= dec32table(op - match)
        Call LZ4_COPY_b8(dst, match, op)
      Else
        Call LZ4_COPY_b8(dst, match, op)
        op += 4
        match += 4
      End If

      ' A match ending past fastoend is copied with care: a bulk copy up to shortoend, then single
      ' bytes. It may not reach into the final five bytes, which must be literals.
      length = op + len
      If length > fastoend Then
        If length > safeOutput Then GoTo OutputError ' Error : last 5 bytes must be literals

        If op < shortoend Then
          safecpy = LZ4_WILDCOPY_RETURN_NUMBER_OF_BYTES_COPIED(dst, match, op, shortoend)
          match += safecpy
          op += safecpy
        End If

        While op < length
          dst(op) = dst(match)
          match += 1
          op += 1
        End While
        op = length
      Else
        If op < length Then
          LZ4_WILDCOPY_RETURN_NUMBER_OF_BYTES_COPIED(dst, match, op, length)
        End If
        op = length
      End If
    End While
    ' Counts the source bytes read from src_0, including the final literal run.
    Return (ip - src_0)

OutputError:
    Return -(ip - src_0)

  End Function

  Public Shared Function LZ4_uncompress_safe64(ByVal src() As Byte,
                                               ByVal dst() As Byte,
                                               ByVal src_0 As Int32,
                                               ByVal dst_0 As Int32,
                                               ByVal dst_len As Int32) As Int32
    Const COPYLENGTH As Int32 = 8
    Const LASTLITERALS As Int32 = 5

    Dim token As UInt32
    Dim dec32table As Int32() = Inc32table
    Dim decode64table As Int32() = Dec64table
    Dim ip As Int32 = src_0
    Dim op As Int32 = dst_0
    Dim oend As Int32 = op + dst_len
    Dim len As Int32, length As Int32
    Dim cpy As Int32
    Dim safecpy As Int32
    Dim match As Int32

    Dim safeOutput As Int32 = oend - LASTLITERALS
    Dim shortoend As Int32 = oend - COPYLENGTH
    Dim fastoend As Int32 = oend - COPYLENGTH - 4

    While True
      token = src(ip)
      ip += 1
      len = CByte(token >> 4)

      If len = 15 Then
        Dim s As Int32

        s = src(ip)
        ip += 1

        While s = 255
          len += 255
          s = src(ip)
          ip += 1
        End While
        len += s
      End If
      cpy = op + len

      If cpy > shortoend Then ' Error: not enough space for another sequence
        If cpy <> oend Then GoTo OutputError
        Call LZ4_WILDCOPY(src, ip, dst, op, len)
        ip += len
        Exit While
      End If
      If op < cpy Then
        safecpy = LZ4_SECURECOPY(src, ip, dst, op, cpy)
        ip += safecpy
        op += safecpy
      End If
      ip -= (op - cpy)
      op = cpy
      match = cpy - LZ4_READ_LITTLEENDIAN_16(src, ip)
      ip += 2


      If match < dst_0 Then GoTo OutputError ' Error : offset outside buffers
      len = CByte(token And &HFUL)

      If len = 15 Then
        While src(ip) = 255
          ip += 1
          len += 255
        End While

        len += src(ip)
        ip += 1
      End If

      ' Offsets below 8 take this path: after the first 4 bytes, dec32table and then dec64table
      ' move match so that 8-byte copies become valid. An offset of 4 ends with a distance of 8,
      ' because op moves on after COPY_b8 while match stays.
      If (op - match) < 8 Then
        Dim dec64 As Int32 = decode64table(op - match)

        dst(op + 0) = dst(match + 0)
        dst(op + 1) = dst(match + 1)
        dst(op + 2) = dst(match + 2)
        dst(op + 3) = dst(match + 3)

        op += 4
        match += 4
        match -= dec32table(op - match)
        LZ4_COPY_b8(dst, match, op)
        op += 4
        match -= dec64

      Else

        ' With a distance of 8 or more, eight bytes can be copied at once without reading bytes
        ' that are not yet written.
        LZ4_COPY_b8_IM(dst, match, op)

        op += 8
        match += 8
      End If

      ' Eight match bytes are already written, four more than the minimum, so 4 is subtracted; the
      ' match totals len + 4 bytes, as in the 32-bit variant.
      length = op + len - 4

      If length > fastoend Then
        If length > safeOutput Then GoTo OutputError ' Error : last 5 bytes must be literals

        If op < shortoend Then
          safecpy = LZ4_WILDCOPY_RETURN_NUMBER_OF_BYTES_COPIED(dst, match, op, shortoend)
          match += safecpy
          op += safecpy
        End If

        While op < length
          dst(op) = dst(match)
          match += 1
          op += 1
        End While
        op = length
      Else
        If op < length Then
          LZ4_WILDCOPY_RETURN_NUMBER_OF_BYTES_COPIED(dst, match, op, length)
        End If
        op = length
      End If
    End While
    Return (ip - src_0)

OutputError:
    ' The negative count marks where in the source decoding stopped.
    Return -(ip - src_0)

  End Function

End Class
End Namespace
