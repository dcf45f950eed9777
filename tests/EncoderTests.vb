Imports K4os.Compression.LZ4

Public Class EncoderTests
    <Fact>
    Public Sub Ascii85KnownValueAndLineBreaks()
        Dim a As New Encoder.Ascii85
        Assert.Equal("<~F*2M7/c~>", a.Encode(Encoding.UTF8.GetBytes("sure.")))
        ' 25 groups of text, one zero group ("z"), then a 3-byte tail.
        Dim text = New String("x"c, 100) & New String(ChrW(0), 4) & "end"
        Dim enc = a.Encode(Encoding.UTF8.GetBytes(text))
        Dim lines = enc.Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal(2, lines.Length)
        Assert.Equal(75, lines(0).Length)
        Assert.StartsWith("<~", enc)
        Assert.EndsWith("zASu#~>", enc)
        Assert.Equal(text, a.Decode(enc))
        Assert.Equal(text, a.Decode(a.Encode(Encoding.UTF8.GetBytes(text))))
    End Sub

    <Fact>
    Public Sub Ascii85DecodeErrors()
        Dim a As New Encoder.Ascii85
        Assert.Throws(Of Exception)(Sub() a.Decode("F*2M7/c"))
        Assert.Throws(Of Exception)(Sub() a.Decode("<~F*2M7/c"))
        Assert.Throws(Of Exception)(Sub() a.Decode("<~F*v~>"))
        Assert.Throws(Of Exception)(Sub() a.Decode("<~F*z~>"))
        Assert.Throws(Of Exception)(Sub() a.Decode("<~F*2M7/~>"))
        a.EnforceMarks = False
        Assert.Equal("sure.", a.Decode("F*2M7/c"))
        Assert.Equal("F*2M7/c", a.Encode(Encoding.UTF8.GetBytes("sure.")))
    End Sub

    <Fact>
    Public Sub RotCiphers()
        Assert.Equal("Uryyb, Jbeyq!", Encoder.ROT13.Encode("Hello, World!"))
        Assert.Equal("Hello, World!", Encoder.ROT13.Encode("Uryyb, Jbeyq!"))
        Assert.Equal("Nop678 9", Encoder.ROT18.Encode("Abc123 4"))
        Assert.Equal("w6==@ 2", Encoder.ROT47.Encode("Hello a"))
        Assert.Equal("Hello a", Encoder.ROT47.Encode("w6==@ 2"))
        Assert.Equal("", Encoder.ROT13.Encode(Nothing))
        Assert.Equal("", Encoder.ROT18.Encode(""))
        Assert.Equal("", Encoder.ROT47.Encode(""))
    End Sub

    Private Shared Function Lz4Sample() As Byte()
        ' Runs whose matches sit 1 to 7 bytes back, a long literal run and a long far match.
        Dim ms As New MemoryStream
        For p = 1 To 7
            Dim unit = Encoding.ASCII.GetBytes("abcdefg".Substring(0, p))
            For i = 1 To 40 : ms.Write(unit, 0, unit.Length) : Next
        Next
        Dim r As New Random(5)
        Dim noise(299) As Byte
        r.NextBytes(noise)
        ms.Write(noise, 0, 300)
        ms.Write(noise, 0, 300)
        ms.Write(Encoding.ASCII.GetBytes("the end of it"), 0, 13)
        Return ms.ToArray()
    End Function

    <Fact>
    Public Sub LZ4DecodesK4osBlock()
        Dim src = Lz4Sample()
        Dim comp(LZ4Codec.MaximumOutputSize(src.Length) - 1) As Byte
        Dim n = LZ4Codec.Encode(src, 0, src.Length, comp, 0, comp.Length, LZ4Level.L00_FAST)
        ReDim Preserve comp(n - 1)
        Dim d32(src.Length - 1) As Byte
        Assert.Equal(n, Compression.LZ4.LZ4_uncompress_safe32(comp, d32, 0, 0, src.Length))
        Assert.Equal(src, d32)
        Dim d64(src.Length - 1) As Byte
        Assert.Equal(n, Compression.LZ4.LZ4_uncompress_safe64(comp, d64, 0, 0, src.Length))
        Assert.Equal(src, d64)
        ' At an offset inside larger arrays.
        Dim big(n + 9) As Byte
        Array.Copy(comp, 0, big, 10, n)
        Dim d2(src.Length + 4) As Byte
        Assert.Equal(n, Compression.LZ4.LZ4_uncompress_safe32(big, d2, 10, 5, src.Length))
        Assert.Equal(src, d2.Skip(5).ToArray())
    End Sub

    <Fact>
    Public Sub LZ4Errors()
        ' A match 1 byte back at the very start points before the output.
        Dim bad As Byte() = {&H0, 1, 0, &H50, 1, 2, 3, 4, 5}
        Assert.Equal(-3, Compression.LZ4.LZ4_uncompress_safe32(bad, New Byte(19) {}, 0, 0, 20))
        Assert.Equal(-3, Compression.LZ4.LZ4_uncompress_safe64(bad, New Byte(19) {}, 0, 0, 20))
        ' A final literal run that does not end at dst_len.
        Dim lit As Byte() = {&H50, 1, 2, 3, 4, 5}
        Assert.True(Compression.LZ4.LZ4_uncompress_safe32(lit, New Byte(5) {}, 0, 0, 6) < 0)
        Assert.True(Compression.LZ4.LZ4_uncompress_safe64(lit, New Byte(5) {}, 0, 0, 6) < 0)
        Dim ok(4) As Byte
        Assert.Equal(6, Compression.LZ4.LZ4_uncompress_safe32(lit, ok, 0, 0, 5))
        Assert.Equal(New Byte() {1, 2, 3, 4, 5}, ok)
    End Sub

    <Fact>
    Public Sub ZLibDecompress()
        Dim data = Encoding.ASCII.GetBytes(String.Concat(Enumerable.Repeat("zlib data, ", 50)))
        Dim ms As New MemoryStream
        ms.WriteByte(&H78) : ms.WriteByte(&H9C)
        Using ds As New System.IO.Compression.DeflateStream(ms, System.IO.Compression.CompressionMode.Compress, True)
            ds.Write(data, 0, data.Length)
        End Using
        Dim a As UInteger = 1, b As UInteger = 0
        For Each x In data
            a = (a + x) Mod 65521UI
            b = (b + a) Mod 65521UI
        Next
        Dim adler = (b << 16) Or a
        For s = 24 To 0 Step -8
            ms.WriteByte(CByte((adler >> s) And &HFFUI))
        Next
        Assert.Equal(data, Compression.ZLib.Decompress(ms.ToArray(), data.Length))
        ' Corrupt data is refused, not given back as zeros
        Assert.Throws(Of InvalidDataException)(Function() Compression.ZLib.Decompress(New Byte() {&H78, &H9C, 1, 2, 3}, 10))
    End Sub
End Class
