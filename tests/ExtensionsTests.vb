Imports System.Globalization
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports RENLAVO.Utilities.Extensions

Public Class ExtensionsTests

    ''' <summary>
    ''' Wraps the given bytes in a reader positioned at 0.
    ''' </summary>
    Private Shared Function R(ParamArray b As Byte()) As BinaryReader
        Return New BinaryReader(New MemoryStream(b))
    End Function

    <Fact>
    Public Sub BinaryReaderStrings()
        ' Reading stops at the NUL and consumes it, so "AB\0" leaves the position at 3.
        Dim br = R(65, 66, 0, 67)
        Assert.Equal("AB", br.ReadNullTerminatedAnsiString(1252))
        Assert.Equal(3L, br.BaseStream.Position)
        ' With a limit of 3 and no NUL inside, the result is Nothing. The next line shows a NUL
        ' just after the 3 characters is still accepted.
        Assert.Null(R(65, 66, 67, 68, 0).ReadNullTerminatedAnsiString(1252, 3))
        Assert.Equal("ABC", R(65, 66, 67, 0).ReadNullTerminatedAnsiString(1252, 3))
        ' Asking for 5 bytes with only 2 present returns what exists; byte E9 in code page 1252 is
        ' "é".
        Assert.Equal("A" & ChrW(&HE9), R(65, &HE9).ReadAnsiString(5, 1252))
        ' The two-byte zero ends the UTF-16 string and is consumed, giving position 6.
        br = R(65, 0, 66, 0, 0, 0, 67, 0)
        Assert.Equal("AB", br.ReadNullTerminatedUnicodeString())
        Assert.Equal(6L, br.BaseStream.Position)
        ' The limit counts bytes: 4 bytes are two UTF-16 characters.
        Assert.Equal("AB", R(65, 0, 66, 0, 67, 0).ReadUnicodeStringWithMaxLength(4))
        ' A zero character inside the 6-byte limit ends the string early.
        Assert.Equal("A", R(65, 0, 0, 0, 67, 0).ReadUnicodeStringWithMaxLength(6))
        ' A count past the end of the stream is tolerated and returns the characters present.
        Assert.Equal("AB", R(65, 0, 66, 0).ReadUnicodeString(9))
        Assert.Equal("AB", R(0, 65, 0, 66).ReadUnicodeStringBE(4))
    End Sub

    <Fact>
    Public Sub BinaryReaderReadStringModes()
        ' 0: ANSI up to count, cut at the first NUL
        Assert.Equal("AB", R(65, 66, 0, 67).ReadString(1252, 4, 0))
        ' 0: an ANSI zero stops reading, and the zero padding after it is not taken for UTF-16
        Dim padded = R(65, 66, 0, 0, 0, 0)
        Assert.Equal("AB", padded.ReadString(1252, 6, 0))
        Assert.Equal(3L, padded.BaseStream.Position)
        ' 0: a zero at an odd index switches to UTF-16 and stops at an even zero
        Dim br = R(65, 0, 66, 0, 0, 0, 99, 99)
        ' Bytes 0 to 3 are "A" and "B" in UTF-16. The zero at even index 4 ends the string and is
        ' the last byte consumed, so the position is 5 even though count was 3.
        Assert.Equal("AB", br.ReadString(1252, 3, 0))
        Assert.Equal(5L, br.BaseStream.Position)
        ' = count: count bytes in the code page; > count: that many bytes as UTF-16
        Assert.Equal("AB" & ChrW(&HE9), R(65, 66, &HE9).ReadString(1252, 3, 3))
        ' A mode of 4, above count 2, reads 4 bytes as UTF-16, which is two characters.
        Assert.Equal("AB", R(65, 0, 66, 0).ReadString(1252, 2, 4))
    End Sub

    <Fact>
    Public Sub BinaryReaderBigEndianNumbers()
        Assert.Equal(CShort(&H1234), R(&H12, &H34).ReadInt16BE())
        ' 1 × 65536 + 2 × 256 + 3 = 66051.
        Assert.Equal(66051, R(1, 2, 3).ReadInt24BE())
        Assert.Equal(&H10203040506L, R(1, 2, 3, 4, 5, 6).ReadInt48BE())
        ' FFFFFFFE read as signed 32-bit two's complement is -2.
        Assert.Equal(-2, R(255, 255, 255, 254).ReadInt32BE())
        Assert.Equal(&H102030405060708L, R(1, 2, 3, 4, 5, 6, 7, 8).ReadInt64BE())
        Assert.Equal(CUShort(&HFF01), R(255, 1).ReadUInt16BE())
        Assert.Equal(&HFF0102UI, R(255, 1, 2).ReadUInt24BE())
        Assert.Equal(&HFF010203UI, R(255, 1, 2, 3).ReadUInt32BE())
        Assert.Equal(&HFF02030405060708UL, R(255, 2, 3, 4, 5, 6, 7, 8).ReadUInt64BE())
        Assert.Equal(1.0F, R(&H3F, &H80, 0, 0).ReadSingleBE())
        Assert.Equal(-2.0, R(&HC0, 0, 0, 0, 0, 0, 0, 0).ReadDoubleBE())
        ' The size picks how many big-endian bytes are read: 01 00 00 is 65536.
        Assert.Equal(65536UL, R(1, 0, 0).ReadSizedUIntBE(3))
        Assert.Equal(&H102UL, R(1, 2).ReadSizedUIntBE(2))
        ' More than 8 bytes cannot fit a UInt64 and is rejected.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() R(1).ReadSizedUIntBE(9))
        ' Little-endian 7-bit groups: AC gives 44 with the continuation bit set, then 2 × 128 =
        ' 256, so 44 + 256 = 300.
        Assert.Equal(300, R(&HAC, 2).ReadVarInt())
        Assert.Equal(300L, R(&HAC, 2).ReadVarLong())
        ' Big-endian groups: 81 gives 1 with continuation, then 1 × 128 + 0 = 128.
        Assert.Equal(128UL, R(&H81, 0).ReadVarUIntBE())
        ' Nine FF bytes set all 64 bits: -1 when signed, UInt64.MaxValue when unsigned.
        Assert.Equal(-1L, R(255, 255, 255, 255, 255, 255, 255, 255, 255).ReadVarIntBE())
        Assert.Equal(UInt64.MaxValue, R(255, 255, 255, 255, 255, 255, 255, 255, 255).ReadVarUIntBE())
    End Sub

    <Fact>
    Public Sub BinaryReaderRangesAndReadToEnd()
        Dim br = R(0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11)
        ' CanRead is true only while position + count stays within the length: 0 + 12 fits the 12
        ' bytes, 13 does not, and a negative count is refused.
        Assert.True(br.CanRead(12))
        Assert.False(br.CanRead(13))
        Assert.False(br.CanRead(-1))
        br.Skip(10)
        ' From position 10 the four bytes ending at and including that byte (7 to 10) are
        ' returned, and the position moves back to 7.
        Assert.Equal(New Byte() {7, 8, 9, 10}, br.ReverseFillBuffer(4))
        Assert.Equal(7L, br.BaseStream.Position)
        br.BaseStream.Position = 2
        ' From position 2 only bytes 0 to 2 exist, so asking for 5 returns 3 bytes rather than
        ' failing.
        Assert.Equal(New Byte() {0, 1, 2}, br.ReverseFillBuffer(5))
        Assert.Empty(br.ReverseFillBuffer(0))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() br.ReverseFillBuffer(-1))
        br.BaseStream.Position = 9
        ' ReadToEnd returns the rest from position 9; once at the end it returns Nothing instead
        ' of an empty array.
        Assert.Equal(New Byte() {9, 10, 11}, br.ReadToEnd())
        Assert.Null(br.ReadToEnd())
        ' The bytes at indexes 1 and 2 have the high bit set (continuation) and byte 3 does not.
        br = R(5, &H81, &H82, 3)
        ' Walking back from index 3 over the continuation bytes stops after index 0 (5 has no high
        ' bit), so the varint starts at 1 and the position is left there.
        Assert.Equal(1L, br.GetVarIntStartOffset(3))
        Assert.Equal(1L, br.BaseStream.Position)
        ' Index 2 holds a continuation byte, so it cannot end a varint; indexes beyond the data or
        ' below 0 also give -1.
        Assert.Equal(-1L, br.GetVarIntStartOffset(2))
        Assert.Equal(-1L, br.GetVarIntStartOffset(4))
        Assert.Equal(-1L, br.GetVarIntStartOffset(-1))
    End Sub

    <Fact>
    Public Sub ByteArrays()
        Dim a As Byte() = {1, 1, 1, 2}
        ' Append returns a new array with the argument's bytes after the original ones.
        Assert.Equal(New Byte() {1, 1, 1, 2, 9}, a.Append(New Byte() {9}))
        ' Appending Nothing returns the same instance, not a copy.
        Assert.Same(a, a.Append(CType(Nothing, Byte())))
        ' Offset 1 + count 3 = 4 fits the length; 1 + 4 does not; offset 4 is at the end and fails
        ' even with count 0.
        Assert.True(ByteArrayExtension.CanRead(a, 1, 3))
        Assert.False(ByteArrayExtension.CanRead(a, 1, 4))
        Assert.False(ByteArrayExtension.CanRead(a, 4, 0))
        ' Matches may overlap: {1, 1} is found at 0 and again at 1.
        Assert.Equal(New List(Of Integer) From {0, 1}, a.IndexOfAll(New Byte() {1, 1}, 0))
        ' Two empty arrays are expected to compare as not equal.
        Assert.False((New Byte() {}).IsEqual(New Byte() {}))
        Assert.True(a.IsEqual(New Byte() {1, 1, 1, 2}))
        Assert.True(a.IsMatch(2, 1, 2))
        Assert.False(a.IsMatch(3, 2, 0))
        Assert.True((New Byte() {0, 0}).ContainsOnlyNullBytes())
        Assert.False(a.ContainsOnlyNullBytes())
        Assert.Equal(New Byte() {1, 2}, a.SubArray(2, 2))
        Assert.Equal(New Byte() {1, 1}, a.Truncate(2))
        ' A length at or above the array length returns the same instance; a negative length gives
        ' Nothing.
        Assert.Same(a, a.Truncate(9))
        Assert.Null(a.Truncate(-1))
        Assert.Equal("01-FF", (New Byte() {1, 255}).ToByteString())
        ' Same MD5 digest that GetMD5Hash gives for "abc" below, in hyphenated form.
        Assert.Equal("90-01-50-98-3C-D2-4F-B0-D6-96-3F-7D-28-E1-7F-72", ByteArrayExtension.ComputeHash(Encoding.ASCII.GetBytes("abc")))
    End Sub

    <Fact>
    Public Sub DateTimes()
        ' One day after the Unix epoch is 86400 seconds.
        Assert.Equal(86400L, New DateTime(1970, 1, 2).ToUnix())
        ' An empty host gives Date.MinValue instead of throwing.
        Assert.Equal(Date.MinValue, Date.Now.GetNetworkTime(""))
        ' A one-shot NTP server on loopback answers with transmit seconds 3600 after 1900.
        Using server As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 123))
            Dim answer = Task.Run(Sub()
                                      Dim peer As Net.IPEndPoint = Nothing
                                      server.Receive(peer)
                                      Dim reply(47) As Byte
                                      ' Bytes 40 to 43 of the 48-byte NTP packet hold the transmit
                                      ' seconds big-endian, so setting bytes 42 and 43 gives
                                      ' &H0E10.
                                      reply(42) = &HE : reply(43) = &H10
                                      server.Send(reply, 48, peer)
                                  End Sub)
            ' 3600 seconds after 1900-01-01 is 01:00 that day, with no time-zone shift applied to
            ' the expected value.
            Assert.Equal(New Date(1900, 1, 1, 1, 0, 0), Date.Now.GetNetworkTime("127.0.0.1"))
            ' Waiting here surfaces any exception raised by the server task.
            answer.Wait()
        End Using
        ' A server that never answers: the call gives up after its receive timeout.
        Using silent As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 123))
            Dim unanswered = Task.Run(Function() Date.Now.GetNetworkTime("127.0.0.1"))
            ' The 10-second bound holds only if the call's own receive timeout is shorter than
            ' that.
            Assert.True(unanswered.Wait(10000))
            Assert.Equal(Date.MinValue, unanswered.Result)
        End Using
        Assert.True(Date.MinValue.IsEmpty())
    End Sub

    <Fact>
    Public Sub DirectoryAndFileInfo()
        Dim d = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()))
        Try
            ' The probe leaves no file in the temp folder (a file another test made there is gone soon after).
            Dim tempFiles = Function() Directory.GetFiles(Path.GetTempPath(), "tmp*.tmp")
            Dim before = tempFiles()
            Assert.True(d.IsWritable())
            Dim added = tempFiles().Except(before).ToList()
            Thread.Sleep(500)
            Assert.Empty(added.Where(AddressOf File.Exists))
            ' A folder that does not exist reports False instead of throwing.
            Assert.False(New DirectoryInfo(Path.Combine(d.FullName, "none")).IsWritable())
            Assert.True(d.IsEmpty())
            Dim f = New FileInfo(Path.Combine(d.FullName, "a.bin"))
            ' A missing file reports False for both checks, while IsZeroLength throws
            ' FileNotFoundException.
            Assert.False(f.CanRead())
            Assert.False(f.CanWrite())
            Assert.Throws(Of FileNotFoundException)(Sub() f.IsZeroLength())
            File.WriteAllBytes(f.FullName, New Byte() {})
            ' FileInfo caches what it found at creation, when the file was absent; Refresh is
            ' needed before the checks can see the new file.
            f.Refresh()
            Assert.True(f.CanRead())
            Assert.True(f.CanWrite())
            Assert.True(f.IsZeroLength())
            Assert.False(d.IsEmpty())
            ' Only the ancestors are listed, root first as "", and the folder itself ("in") is
            ' left out.
            Assert.Equal({"", "srv", "data"}, New DirectoryInfo("/srv/data/in").GetDirectoryList())
            ' A root folder has no ancestors, so its list is empty.
            Assert.Empty(New DirectoryInfo(Path.GetPathRoot(d.FullName)).GetDirectoryList())
        Finally
            d.Delete(True)
        End Try
    End Sub

    <Fact>
    Public Sub EncodingListAndStream()
        ' The UTF-8 preamble is stripped before decoding; only a preamble, or Nothing, both give
        ' "".
        Assert.Equal("abc", Encoding.UTF8.GetStringWithoutPreamble(New Byte() {&HEF, &HBB, &HBF, 97, 98, 99}))
        Assert.Equal("", Encoding.UTF8.GetStringWithoutPreamble(New Byte() {&HEF, &HBB, &HBF}))
        Assert.Equal("", Encoding.UTF8.GetStringWithoutPreamble(Nothing))
        Assert.Equal("Hello", Encoding.UTF8.GetStringWithoutPreamble(Encoding.UTF8.GetBytes("Hello")))
        Dim l As New List(Of String)
        ' Add with a format string and arguments stores the String.Format result as one entry.
        l.Add("{0}", 7)
        l.Add("{0}{1}", 1, 2)
        ' A leading integer indents the entry with that many spaces, so 4 gives "    7".
        l.Add(4, "{0}", 7)
        l.Add(2, "{0}{1}", "a", "b")
        ' AppendLine adds one empty entry.
        l.AppendLine()
        Assert.Equal(New String() {"7", "12", "    7", "  ab", ""}, l.ToArray())
        Dim s As New MemoryStream(New Byte(2) {})
        ' An offset is valid only below the length: 2 is inside 3 bytes, 3 is not, and neither is
        ' -1.
        Assert.True(s.HasOffset(2))
        Assert.False(s.HasOffset(3))
        Assert.False(s.HasOffset(-1))
    End Sub

    <Fact>
    Public Sub StringHelpers()
        Dim o As String = Nothing
        Assert.True("0aF9".ContainsHexDigits())
        Assert.False("0g".ContainsHexDigits())
        ' The out argument receives the text before the first invalid character, here "ab" before
        ' the space.
        Assert.True("ab cd".ContainsInvalidUriChars(o))
        Assert.Equal("ab", o)
        ' With True a space is allowed, but a tab is still invalid.
        Assert.False("ab cd".ContainsInvalidUriChars(True, o))
        Assert.True(("ab" & vbTab & "c").ContainsInvalidUriChars(True, o))
        ' The out argument receives "x", the text before ChrW(1).
        Assert.True(("x" & ChrW(1) & "y").ContainsNonPrintableChars(o))
        Assert.Equal("x", o)
        ' The text is cut at ChrW(20), but the tab before it is kept.
        Assert.Equal("a" & vbTab, ("a" & vbTab & ChrW(20) & "b").TruncateAtNonPrintableChars())
        Assert.True("aBc".Contains("BC", StringComparison.OrdinalIgnoreCase))
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", "abc".GetMD5Hash().Replace("-", ""))
        ' 16 hex pairs take 32 characters, plus 15 hyphens, 47 in all.
        Assert.Equal(47, "abc".GetMD5Hash().Length)
        ' Two characters from index 1 ("bc") are replaced by "Z".
        Assert.Equal("aZdef", "abcdef".ReplaceSubstring(1, 2, "Z"))
        Dim abc = "abc"
        ' A start equal to the length, or start + length past the end (1 + 3 > 3), throws
        ' ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() abc.ReplaceSubstring(3, 0, "Z"))
        Assert.Throws(Of ArgumentException)(Sub() abc.ReplaceSubstring(1, 3, "Z"))
        Assert.Equal("ab", "abc".Truncate(2))
        Assert.Equal("line", ("line" & Environment.NewLine).RemoveTrailingNewline())
        Assert.Equal("a" & Environment.NewLine & "b" & vbTab, "a\r\nb\t".Unescape())
        Dim c = Thread.CurrentThread.CurrentCulture
        ' The invariant culture fixes "." as the decimal separator for the expected strings; the
        ' old culture is restored in Finally.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            ' 1572864 is 1.5 × 1048576, and the argument sets two decimals.
            Assert.Equal("1.50 MB", 1572864L.ToFormattedString(2))
            ' Below 1 KB the value is still shown in KB, so 512 bytes is 0.50 KB; 2147483648 is 2
            ' × 1073741824, 2.00 GB.
            Assert.Equal("0.50 KB", 512L.ToFormattedString())
            Assert.Equal("2.00 GB", 2147483648UL.ToFormattedString())
            Assert.Equal("5.00 MB", 5242880L.ToMegabytes())
        Finally
            Thread.CurrentThread.CurrentCulture = c
        End Try
        ' Only the two largest units are shown, so 5 minutes are dropped.
        Assert.Equal("1 day, 3 hrs", New TimeSpan(1, 3, 5, 0).ToFormattedString())
        ' With zero hours the second unit is left out rather than replaced by minutes.
        Assert.Equal("2 days", New TimeSpan(2, 0, 5, 0).ToFormattedString())
        Assert.Equal("2 hrs, 1 min", New TimeSpan(2, 1, 5).ToFormattedString())
        Assert.Equal("1 min, 30 secs", TimeSpan.FromSeconds(90).ToFormattedString())
        Assert.Equal("0 secs", TimeSpan.Zero.ToFormattedString())
    End Sub

    <Fact>
    Public Sub SynchronizeInvokeRunsOnFormThread()
        Using f As New Form
            ' Reading Handle creates the window on the test thread, which the invoke helpers need
            ' to tell other threads apart from it.
            Dim h = f.Handle
            Dim ui = Thread.CurrentThread.ManagedThreadId, ran = -1, queued = -1
            ' Called on the form's own thread, the action runs there directly.
            f.SafeInvoke(Sub() ran = Thread.CurrentThread.ManagedThreadId, Nothing)
            Assert.Equal(ui, ran)
            ran = -1
            ' From a worker thread both calls must marshal to the form's thread: SafeInvoke waits
            ' for the action, SafeBeginInvoke only queues it.
            Dim t = Task.Run(Sub()
                                       f.SafeInvoke(Sub() ran = Thread.CurrentThread.ManagedThreadId, Nothing)
                                       f.SafeBeginInvoke(Sub() queued = Thread.CurrentThread.ManagedThreadId, Nothing)
                                   End Sub)
            Dim until = Environment.TickCount + 10000
            ' DoEvents pumps the messages the marshalled calls wait on. Without it the worker's
            ' SafeInvoke would block until the 10-second limit ran out.
            While (queued = -1 OrElse Not t.IsCompleted) AndAlso Environment.TickCount < until
                Application.DoEvents()
                Thread.Sleep(5)
            End While
            Assert.Equal(ui, ran)
            Assert.Equal(ui, queued)
        End Using
    End Sub

    <Fact>
    Public Sub SuspendAndResumePaintPair()
        Using f As New Form
            ' Showing the form creates its handle, so Invalidated can be raised.
            f.Show()
            Dim n = 0
            AddHandler f.Invalidated, Sub() n += 1
            ' Suspends nest: the first Resume must not invalidate.
            f.SuspendPaint()
            f.SuspendPaint()
            f.ResumePaint()
            Assert.Equal(0, n)
            ' Only the Resume matching the outermost Suspend invalidates, and it does so once.
            f.ResumePaint()
            Assert.Equal(1, n)
        End Using
    End Sub

End Class
