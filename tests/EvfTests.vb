Imports System.IO.Compression
Imports System.Security.Cryptography
Imports RENLAVO.Utilities.SourceUtils

' Images made by tests/Data/Evf/make.sh (ewfacquire) from tests/Data/Evf/raw.bin
Public Class EvfTests
    ''' <summary>
    ''' Folder of the test images beside the test assembly, ending in "/" so that a file name can
    ''' simply be appended with &amp;.
    ''' </summary>
    Private Shared ReadOnly Dir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Evf") & "/"
    ''' <summary>
    ''' Source bytes that every image must reproduce; the split-image test builds its expected
    ''' content from the first 16384 of them.
    ''' </summary>
    Private Shared ReadOnly Raw As Byte() = File.ReadAllBytes(Dir & "raw.bin")

    ''' <summary>
    ''' Reads from the current position until Read returns 0. A stream may return fewer bytes than
    ''' asked, for example at a chunk or segment boundary, and the loop still collects everything.
    ''' </summary>
    Private Shared Function ReadAll(s As Stream) As Byte()
        Dim ms As New MemoryStream
        ' 5000 bytes is not a multiple of the 8192-byte chunk, so the second read (5000 to 9999)
        ' already straddles the first chunk boundary.
        Dim buf(4999) As Byte
        Dim n As Integer = s.Read(buf, 0, buf.Length)
        While n > 0
            ms.Write(buf, 0, n)
            n = s.Read(buf, 0, buf.Length)
        End While
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Takes a single Read and asserts it filled all count bytes, so a short read across chunks
    ''' fails here instead of yielding a truncated array.
    ''' </summary>
    Private Shared Function ReadAt(s As Stream, offset As Long, origin As SeekOrigin, count As Integer) As Byte()
        s.Seek(offset, origin)
        Dim buf(count - 1) As Byte
        Assert.Equal(count, s.Read(buf, 0, count))
        Return buf
    End Function

    ''' <summary>
    ''' The three images hold the same raw data, so each must give identical content, seek behaviour
    ''' and case metadata.
    ''' </summary>
    <Theory>
    <InlineData("plain.E01")>
    <InlineData("packed.E01")>
    <InlineData("old.E01")>
    Public Sub ImageGivesDataAndCaseInformation(name As String)
        Using e As New EvfStream(Dir & name)
            Assert.Equal(Raw.LongLength, e.Length)
            Assert.Equal(Raw, ReadAll(e))
            ' Bytes 20000 to 28999 span chunk 2 (16384 to 24575) and chunk 3 (24576 onward).
            Assert.Equal(Raw.Skip(20000).Take(9000).ToArray(), ReadAt(e, 20000, SeekOrigin.Begin, 9000))
            ' From End, -100 lands at Length - 100, the start of the last 100 bytes.
            Assert.Equal(Raw.Skip(Raw.Length - 100).ToArray(), ReadAt(e, -100, SeekOrigin.End, 100))
            ' The previous read left the position at Length, so moving by -Length + 100 from
            ' Current lands on byte 100.
            Assert.Equal(Raw.Skip(100).Take(10).ToArray(), ReadAt(e, -Raw.Length + 100, SeekOrigin.Current, 10))
            ' After ReadChunk, of the current chunk or another, Read goes on with the chunk after it
            For Each n As Integer In {0, 2}
                ' For n = 0 the next Read must start at byte 8192; for n = 2 it must start at
                ' 24576, even though the earlier reads had moved elsewhere.
                e.ReadChunk(n)
                Dim buf(99) As Byte
                Assert.Equal(100, e.Read(buf, 0, 100))
                Assert.Equal(Raw.Skip((n + 1) * 8192).Take(100).ToArray(), buf)
            Next
            Assert.Equal("CASE-42", e.CaseNumber)
            Assert.Equal("Examiner-J", e.Examiner)
            Assert.Equal("EV-7", e.EvidenceNumber)
            Assert.Equal("Test-description", e.UniqueDescription)
            Assert.Equal("Some-notes", e.Notes)
            Assert.Equal(New Date(2026, 12, 15, 21, 26, 22), e.DateAcquired)
            Assert.Equal(New Date(2026, 12, 15, 21, 26, 22), e.DateSystem)
            ' MD5Hash is expected in BitConverter.ToString form: upper-case hex pairs joined by
            ' hyphens.
            Assert.Equal(BitConverter.ToString(MD5.Create().ComputeHash(Raw)), e.MD5Hash)
            Assert.Equal(8192, e.ChunkSize)
            Assert.Equal(512, e.BytesPerSector)
            ' 67 sectors of 512 bytes are 34304 bytes; at 8192 bytes (16 sectors) a chunk that is
            ' four full chunks and part of a fifth.
            Assert.Equal(67, e.TotalSectors)
        End Using
    End Sub

    ' SMART segments are named in lower case, and the next one must be found under that case
    <Theory>
    <InlineData("split", "E01", "E02")>
    <InlineData("smart", "s01", "s02")>
    Public Sub ImageSplitOverTwoSegments(name As String, ext1 As String, ext2 As String)
        ' A unique folder per run keeps concurrent runs apart; it is removed in the Finally block.
        Dim tmp As String = Path.Combine(Path.GetTempPath(), "evf-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(tmp)
        Try
            For Each ext As String In {ext1, ext2}
                ' The segments are stored gzip-compressed. Both are expanded under the same base
                ' name, so the second can be found beside the first by its extension alone.
                Using src As New GZipStream(File.OpenRead(Dir & name & "." & ext & ".gz"), CompressionMode.Decompress),
                      dst As FileStream = File.Create(Path.Combine(tmp, name & "." & ext))
                    src.CopyTo(dst)
                End Using
            Next
            ' The expected content is the first 16384 bytes of Raw repeated 70 times, 1146880
            ' bytes in all.
            Dim expected As Byte() = Enumerable.Repeat(Raw.Take(16384), 70).SelectMany(Function(b) b).ToArray()
            ' Only the first segment is named; the stream has to locate the second segment by
            ' itself.
            Using e As New EvfStream(Path.Combine(tmp, name & "." & ext1))
                Assert.Equal(expected.LongLength, e.Length)
                Assert.Equal(expected, ReadAll(e))
                ' Back from the second segment into the first, then across the boundary
                Assert.Equal(expected.Skip(1040000).Take(20000).ToArray(), ReadAt(e, 1040000, SeekOrigin.Begin, 20000))
                Assert.Equal(BitConverter.ToString(MD5.Create().ComputeHash(expected)), e.MD5Hash)
            End Using
        Finally
            ' The recursive delete also removes the expanded segments when an assertion has
            ' failed.
            Directory.Delete(tmp, True)
        End Try
    End Sub

    <Fact>
    Public Sub ExtensionsSectionTypesAndForeignFiles()
        ' Segments 1 to 99 give the type letter followed by two decimal digits.
        Assert.Equal(".E01", EvfStream.GetEVFExtension(1, EvfStream.ImageType.ExpertWitness))
        Assert.Equal(".S99", EvfStream.GetEVFExtension(99, EvfStream.ImageType.Smart))
        ' EVF2 extensions put "x" after the type letter.
        Assert.Equal(".Ex07", Ex01Stream.GetEVF2Extension(7, Ex01Stream.ImageType.ImageFile))
        Assert.Equal(".Lx99", Ex01Stream.GetEVF2Extension(99, Ex01Stream.ImageType.LogicalEvidence))
        ' Each range of 676 segments after 99 steps the letter before the last two
        For k As Integer = 0 To 9
            ' 676 is 26 × 26, the count of two-letter suffixes from AA to ZZ, so the first segment
            ' of range k is 100 + 676k.
            Dim first As Integer = 100 + 676 * k
            ' For k = 0, segment 100 gives ".LAA"; for k = 1, segment 776 gives ".MAA".
            Assert.Equal("." & ChrW(AscW("L"c) + k) & "AA", EvfStream.GetEVFExtension(first, EvfStream.ImageType.LogicalEvidence))
            Assert.Equal("." & ChrW(AscW("E"c) + k) & "ZZ", EvfStream.GetEVFExtension(first + 675, EvfStream.ImageType.ExpertWitness))
            ' 28 = 1 × 26 + 2, which gives the letters B and C. ImageType.Unknown is expected to
            ' use the same "E" letter as ExpertWitness.
            Assert.Equal("." & ChrW(AscW("E"c) + k) & "BC", EvfStream.GetEVFExtension(first + 28, EvfStream.ImageType.Unknown))
            ' For EVF2, the letter after the type letter starts at "x" for segment 100 and rises
            ' by one for each further block of 676.
            Assert.Equal(".E" & ChrW(AscW("x"c) + k) & "AA", Ex01Stream.GetEVF2Extension(first, Ex01Stream.ImageType.ImageFile))
            Assert.Equal(".E" & ChrW(AscW("x"c) + k) & "ZZ", Ex01Stream.GetEVF2Extension(first + 675, Ex01Stream.ImageType.ImageFile))
            Assert.Equal(".L" & ChrW(AscW("x"c) + k) & "BC", Ex01Stream.GetEVF2Extension(first + 28, Ex01Stream.ImageType.LogicalEvidence))
        Next
        ' Section names are expected to match regardless of case ("Table2" and "done"), and a name
        ' with no match gives Unknown.
        Assert.Equal(EvfStream.EvfSectionType.Table2, EvfStream.GetEvfSectionType("Table2"))
        Assert.Equal(EvfStream.EvfSectionType.Done, EvfStream.GetEvfSectionType("done"))
        Assert.Equal(EvfStream.EvfSectionType.Unknown, EvfStream.GetEvfSectionType("sectors2"))
        ' Ex01 is a flag of its own: a test for EVF or AFF does not match it
        Assert.Equal(SourceType.Unknown, SourceType.Ex01Stream And (SourceType.EvfStream Or SourceType.AFFStream))
        ' A file without an EVF signature must make the constructor throw; any exception type is
        ' accepted.
        Assert.ThrowsAny(Of Exception)(Function() New EvfStream(Dir & "raw.bin"))
        Assert.ThrowsAny(Of Exception)(Function() New Ex01Stream(Dir & "raw.bin"))
        ' An E01 image is not accepted as Ex01 input either.
        Assert.ThrowsAny(Of Exception)(Function() New Ex01Stream(Dir & "plain.E01"))
    End Sub

    ' An L01 segment built byte by byte: volume (logical media), one 16 byte chunk, table, ltree and done sections
    <Fact>
    Public Sub LogicalEvidenceFileEntries()
        ' The segment is assembled in memory and then written to a temporary file with an .L01
        ' extension.
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        ' Writes a 76-byte section header: 16-byte NUL-padded name, 8-byte offset of the next
        ' section, 8-byte size, 44 zero bytes. At the point of the offset write, Position is the
        ' header start + 16, so the next offset is the header start + size, and size includes the
        ' header.
        Dim section = Sub(name As String, size As Integer)
                          w.Write(Encoding.ASCII.GetBytes(name.PadRight(16, ChrW(0))))
                          w.Write(ms.Position - 16 + size)
                          w.Write(CLng(size))
                          w.Write(New Byte(43) {})
                      End Sub
        ' After the LVF signature come a byte 1 and the 16-bit values 1 and 0; the first section
        ' header follows immediately.
        w.Write(EvfStream.FileSignatureLVF) : w.Write(CByte(1)) : w.Write(1US) : w.Write(0US)
        section("volume", 76 + 80)
        ' Four 32-bit values, one 64-bit value and 56 zeros make up the 80-byte volume body.
        w.Write(14) : w.Write(1) : w.Write(1) : w.Write(16) : w.Write(1L) : w.Write(New Byte(55) {})
        ' The sectors body is the 16 data bytes plus a 4-byte zero, 20 bytes.
        section("sectors", 76 + 20)
        ' Absolute file offset of the chunk data, which the table entry below must point to.
        Dim chunkAt As Integer = CInt(ms.Position)
        ' "logical content!" is exactly 16 ASCII bytes, the single chunk.
        w.Write(Encoding.ASCII.GetBytes("logical content!")) : w.Write(0)
        ' The table body is 4 + 4 + 8 + 8 + 4 = 28 bytes: entry count 1 first and the chunk's
        ' offset last.
        section("table", 76 + 28)
        w.Write(1) : w.Write(0) : w.Write(0L) : w.Write(0L) : w.Write(chunkAt)
        ' Tab-separated UTF-16 records joined with LF. Entries are numbered Root 0, docs 1, a.txt
        ' 2, b.txt 3, c.txt 4; Root and docs are the two records preceded by "1 2" lines. The be
        ' field of a.txt, "1 1a 8", puts it at hex 1a = 26 for 8 bytes (26 to 33); b.txt sits at
        ' hex 30 = 48 for 8 bytes (48 to 55).
        Dim text As Byte() = Encoding.Unicode.GetBytes(String.Join(vbLf, {"5", "rec", "tb", "16", "", "perm", "0" & vbTab & "0", "n", "",
            "srce", "0" & vbTab & "0", "n", "", "sub", "0" & vbTab & "0", "n", "", "entry", "0" & vbTab & "1", "n	be	ls	opr	du",
            "1	2", "Root	0			", "1	2", "docs	0			", "0	0", "a.txt	1 1a 8			", "0	0", "b.txt	1 30 8		128	",
            "0	0", "c.txt	1 40 4	8	67108864	28", "", ""}))
        ' 48 bytes of ltree header come before the text: 16 zeros, text length, 0, 5, 20 zeros.
        section("ltree", 76 + 48 + text.Length)
        w.Write(New Byte(15) {}) : w.Write(text.Length) : w.Write(0) : w.Write(5) : w.Write(New Byte(19) {}) : w.Write(text)
        ' The done header's next offset points back at itself and its size is 0, which ends the
        ' section chain.
        w.Write(Encoding.ASCII.GetBytes("done".PadRight(16, ChrW(0)))) : w.Write(ms.Position - 16) : w.Write(0L) : w.Write(New Byte(43) {})
        Dim tmp As String = Path.Combine(Path.GetTempPath(), "evf-" & Guid.NewGuid().ToString("N") & ".L01")
        File.WriteAllBytes(tmp, ms.ToArray())
        Try
            Using e As New EvfStream(tmp)
                Assert.True(e.IsLogicalEvidence)
                Assert.Equal("logical content!", Encoding.ASCII.GetString(ReadAll(e)))
                ' Every entry whose data covers absolute offset 30 is returned: a.txt (26 to 33)
                ' and c.txt. No entry covers 100, so the result is Nothing, not an empty array.
                Assert.Equal({2, 4}, e.GetLVFFileIndex(30))
                Assert.Equal({3}, e.GetLVFFileIndex(55))
                Assert.Null(e.GetLVFFileIndex(100))
                ' Paths are built from the ancestors down: a.txt and b.txt sit under docs, c.txt
                ' directly under Root.
                Assert.Equal(Path.Combine("Root", "docs", "a.txt"), e.GetLVFFilePath(2))
                Assert.Equal(Path.Combine("Root", "docs", "b.txt"), e.GetLVFFilePath(3))
                Assert.Equal(Path.Combine("Root", "c.txt"), e.GetLVFFilePath(4))
                ' 30 - 26 = 4 within a.txt. For c.txt the expected 2 puts its start at 28, the
                ' value in its last column.
                Assert.Equal(4, e.GetLVFFileOffset(2, 30))
                Assert.Equal(2, e.GetLVFFileOffset(4, 30))
                ' b.txt is the record whose opr column holds 128; a.txt leaves that column empty.
                Assert.True(e.IsLVFFileDeleted(3))
                Assert.False(e.IsLVFFileDeleted(2))
            End Using
        Finally
            File.Delete(tmp)
        End Try
    End Sub
End Class
