Imports DiscUtils.Streams

Public Class UtilitiesTests
    Private Shared Function TempDir() As String
        ' A fresh folder name per call ("N" gives 32 hex digits with no hyphens); nothing is
        ' created here.
        Return Path.Combine(Path.GetTempPath(), "utiltests_" & Guid.NewGuid().ToString("N"))
    End Function

    <Fact>
    Public Sub SubBufferWindow()
        ' Parent holds bytes 32..63 (value = position) in 16-byte chunks; the window is 24..55.
        Dim p As New SparseMemoryBuffer(16)
        ' Only positions 32 to 63 are written, so with 16-byte chunks only two chunks, at 32 and
        ' 48, exist in the parent.
        p.Write(32, Enumerable.Range(32, 32).Select(Function(i) CByte(i)).ToArray(), 0, 32)
        ' Window offset x maps to parent position 24 + x, for x from 0 to 31.
        Dim sb As New DiscUtils.SubBuffer(p, 24, 32)
        Assert.Equal(32L, sb.Capacity)
        Dim buf(9) As Byte
        ' Only 4 of the 10 requested bytes lie inside the window (28 to 31), and they map to
        ' parent positions 52 to 55.
        Assert.Equal(4, sb.Read(28, buf, 0, 10))
        Assert.Equal(New Byte() {52, 53, 54, 55}, buf.Take(4).ToArray())
        ' A read that starts at the window's end returns 0 instead of throwing.
        Assert.Equal(0, sb.Read(32, buf, 0, 10))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() sb.Read(0, buf, 0, -1))
        ' Unlike Read, Write does not shorten a request: 30 + 4 goes past the 32-byte window, so
        ' it throws.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() sb.Write(30, buf, 0, 4))
        ' Window offsets 28 and 29 land at parent positions 52 and 53.
        sb.Write(28, New Byte() {9, 8}, 0, 2)
        Assert.Equal(9, p(52))
        Assert.Equal(8, p(53))
        Assert.Throws(Of NotSupportedException)(Sub() sb.SetCapacity(5))
        ' The window would end at 70, past the parent's highest written position of 63, so the
        ' constructor rejects it.
        Assert.Throws(Of ArgumentException)(Function() New DiscUtils.SubBuffer(p, 40, 30))
        ' Extents come back in window coordinates: parent data 32 to 63 becomes window 8 to 31,
        ' and Union merges the two chunks into one extent, 8:24.
        Assert.Equal("8:24", String.Join(",", StreamExtent.Union(sb.Extents).Select(Function(e) e.Start & ":" & e.Length)))
        Assert.Equal("10:4", String.Join(",", StreamExtent.Union(sb.GetExtentsInRange(10, 4)).Select(Function(e) e.Start & ":" & e.Length)))
        ' A range running past the data is clipped to the data's end: 20 to 119 becomes 20:12.
        Assert.Equal("20:12", String.Join(",", StreamExtent.Union(sb.GetExtentsInRange(20, 100)).Select(Function(e) e.Start & ":" & e.Length)))
        Dim all = DiscUtils.Utilities.ReadAll(sb)
        Assert.Equal(32, all.Length)
        ' Window offset 9 is parent position 33, which holds the value 33.
        Assert.Equal(CByte(33), all(9))
        ' Only 4 bytes remain after offset 28, so asking for exactly 8 throws IOException.
        Assert.Throws(Of IOException)(Function() DiscUtils.Utilities.ReadFully(sb, 28, 8))
    End Sub

    <Fact>
    Public Sub DiscUtilitiesHelpers()
        Dim b As Byte() = {1, 2, 3, 4, &HFF, &HFF, &HFF, &HFF}
        ' Little-endian reads put the first byte lowest: 1, 2 gives &H201.
        Assert.Equal(&H201US, DiscUtils.Utilities.ToUInt16LittleEndian(b, 0))
        Assert.Equal(&H4030201UI, DiscUtils.Utilities.ToUInt32LittleEndian(b, 0))
        Assert.Equal(&HFFFFFFFF04030201UL, DiscUtils.Utilities.ToUInt64LittleEndian(b, 0))
        ' Four &HFF bytes read as a signed Int32 give -1.
        Assert.Equal(-1, DiscUtils.Utilities.ToInt32LittleEndian(b, 4))
        Assert.Equal(&HFFFFFFFF04030201L, DiscUtils.Utilities.ToInt64LittleEndian(b, 0))
        Dim w(2) As Byte
        ' The low byte is written first, starting at offset 1, and w(0) is left unchanged.
        DiscUtils.Utilities.WriteBytesLittleEndian(&H1234US, w, 1)
        Assert.Equal(New Byte() {0, &H34, &H12}, w)
        ' Each byte becomes one character of the same code, so 255 gives ChrW(255) instead of
        ' being treated as an invalid ASCII byte.
        Assert.Equal("Hi" & ChrW(255), DiscUtils.Utilities.BytesToString(New Byte() {0, 72, 105, 255}, 1, 3))
        ' Ceil divides and rounds up (10 / 4 gives 3); RoundUp returns the next multiple (10 gives
        ' 12), and an exact multiple stays as it is.
        Assert.Equal(3, DiscUtils.Utilities.Ceil(10, 4))
        Assert.Equal(3L, DiscUtils.Utilities.Ceil(12L, 4L))
        Assert.Equal(12, DiscUtils.Utilities.RoundUp(10, 4))
        Assert.Equal(12L, DiscUtils.Utilities.RoundUp(12L, 4L))
        Assert.Equal(3, DiscUtils.Utilities.Log2(8))
        ' Log2 accepts only powers of two; 12 and 0 are both rejected with ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() DiscUtils.Utilities.Log2(12))
        Assert.Throws(Of ArgumentException)(Function() DiscUtils.Utilities.Log2(0))
        Dim g As Byte() = {0, &H33, &H22, &H11, 0, &H55, &H44, &H77, &H66, &H88, &H99, &HAA, &HBB, &HCC, &HDD, &HEE, &HFF}
        ' Reading starts at offset 1, and the expected value shows the first three Guid fields
        ' stored byte-reversed and the last eight bytes in order.
        Assert.Equal(New Guid("00112233-4455-6677-8899-aabbccddeeff"), DiscUtils.Utilities.ToGuidLittleEndian(g, 1))
        Dim ft As Byte() = {9, 0, 245, 150, 50, 51, 142, 201, 1}
        ' The eight bytes after the leading 9 are read as the timestamp.
        Assert.Equal(New Date(2009, 2, 13, 23, 31, 30), DiscUtils.Utilities.ReadDateTime(ft, 1))
    End Sub

    <Fact>
    Public Sub DebugHelperWrites()
        Dim dir = TempDir()
        Try
            Dim sub1 = Path.Combine(dir, "a", "b")
            ' The nested folders a\b do not exist yet, so DumpData must create them.
            DebugHelper.DumpData(sub1, "d.bin", New Byte() {1, 2, 3})
            Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(Path.Combine(sub1, "d.bin")))
            Dim ms As New MemoryStream(New Byte() {4, 5, 6})
            ms.Position = 3
            ' The stream's position is already at its end, yet all three bytes are written, so the
            ' dump reads from the start of the stream.
            DebugHelper.DumpStream(dir, "s.bin", ms)
            Assert.Equal(New Byte() {4, 5, 6}, File.ReadAllBytes(Path.Combine(dir, "s.bin")))
            DebugHelper.DumpStream(dir, "s.bin", New MemoryStream(New Byte() {7}))
            ' A second dump to the same name replaces the file instead of appending to it.
            Assert.Equal(New Byte() {7}, File.ReadAllBytes(Path.Combine(dir, "s.bin")))
            Dim log = Path.Combine(dir, "log.txt")
            Dim data = Enumerable.Range(0, 32).Select(Function(i) CByte(i)).ToArray()
            ' Values equal their positions, so the line shows 4 bytes on each side of offset 20
            ' (positions 16 to 23 as hex 10 to 17), followed by ":20".
            DebugHelper.DumpBytes(New BinaryReader(New MemoryStream(data)), 20, 4, log)
            DebugHelper.AppendText("next", log)
            Assert.Equal({"10 11 12 13 14 15 16 17:20", "next"}, File.ReadAllLines(log))
            ' 2 - 4 would start before the stream's beginning, which gives IOException.
            Assert.Throws(Of IOException)(Sub() DebugHelper.DumpBytes(New BinaryReader(New MemoryStream(data)), 2, 4, log))
            Assert.Equal("Empty", DebugHelper.PrintObject(Nothing))
            ' Each public property comes out as "Name: value" followed by a newline, after a
            ' header that begins with the type.
            Dim text = DebugHelper.PrintObject(New With {.Alpha = 1, .Beta = "x"})
            Assert.Contains("Alpha: 1" & Environment.NewLine, text)
            Assert.Contains("Beta: x" & Environment.NewLine, text)
            Assert.StartsWith("Object (type:""", text)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub EnvironmentPathsAndTimestamps()
        Dim dll = Path.Combine(EnvironmentHelper.ApplicationPath(), "RENLAVOUtilities.dll")
        Assert.True(File.Exists(dll))
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), EnvironmentHelper.GetDesktopFolder())
        ' The method name is spelled as the library defines it.
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.Personal), EnvironmentHelper.GetDoucmentsFolder())
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), EnvironmentHelper.GetApplicationDataFolder())
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), EnvironmentHelper.GetLocalApplicationDataFolder())
        ' The helper returns the temp path without a trailing separator.
        Assert.Equal(Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar), EnvironmentHelper.GetTemporaryFolder())
        ' A PE start made byte by byte: header at 64 ("PE", 0, 0, machine, sections), then the link time.
        Dim pe(79) As Byte
        ' Offset 60 holds 64, the position of the header; "PE" and two zero bytes come first, then
        ' 2 bytes of machine and 2 of section count, so the time field starts at 72.
        pe(60) = 64 : pe(64) = &H50 : pe(65) = &H45
        ' 1234567890 seconds after the Unix epoch is 2009-02-13 23:31:30 UTC, the value asserted
        ' below.
        System.BitConverter.GetBytes(1234567890).CopyTo(pe, 72)
        Dim f = Path.GetTempFileName()
        Try
            File.WriteAllBytes(f, pe)
            Assert.Equal(New Date(2009, 2, 13, 23, 31, 30), EnvironmentHelper.GetLinkerTimestampUtc(f))
        Finally
            File.Delete(f)
        End Try
        ' The running assembly's build date must equal the linker time stamped in the library
        ' file.
        Assert.Equal(EnvironmentHelper.GetLinkerTimestampUtc(dll), EnvironmentHelper.GetExecutingAssemblyBuildDate())
        ' This only holds for a build made within the last two days, with 5 minutes allowed for
        ' clock skew.
        Assert.InRange(EnvironmentHelper.GetExecutingAssemblyBuildDate(), Date.UtcNow.AddDays(-2), Date.UtcNow.AddMinutes(5))
    End Sub

    <Fact>
    Public Sub XmlConfigValues()
        ' XmlConfig names its file after the entry assembly, which the test host lacks
        ' (GetEntryAssembly gives Nothing here), so the job runs in a domain that starts an exe.
        Dim dir = TempDir(), name = "CfgHost" & Guid.NewGuid().ToString("N")
        Directory.CreateDirectory(dir)
        ' The name is unique per run, and major version 3 becomes the "_v3" suffix that the
        ' product name is expected to carry.
        Dim ab = AppDomain.CurrentDomain.DefineDynamicAssembly(New Reflection.AssemblyName(name) With {.Version = New Version(3, 1)}, Reflection.Emit.AssemblyBuilderAccess.Save, dir)
        Dim tb = ab.DefineDynamicModule(name, name & ".exe").DefineType("P")
        Dim m = tb.DefineMethod("Main", Reflection.MethodAttributes.Static Or Reflection.MethodAttributes.Public, GetType(Void), Type.EmptyTypes)
        m.GetILGenerator().Emit(Reflection.Emit.OpCodes.Ret)
        tb.CreateType()
        ' A Main that only returns, set as the entry point, is enough for the saved file to be run
        ' as an exe.
        ab.SetEntryPoint(m)
        ab.Save(name & ".exe")
        ' The new domain's base is the test folder, so the test and library assemblies resolve
        ' inside it.
        Dim d = AppDomain.CreateDomain(name, Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        Try
            ' Running the exe first makes it the domain's entry assembly, so this must happen
            ' before the callback creates XmlConfig.
            d.ExecuteAssembly(Path.Combine(dir, name & ".exe"))
            d.DoCallBack(AddressOf XmlConfigJob)
        Finally
            ' The domain is unloaded before any cleanup starts.
            AppDomain.Unload(d)
            Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RENLAVO", name & "_v3")
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
            ' The shared RENLAVO folder is removed only when it is empty, so the settings of other
            ' products stay.
            If Not Directory.EnumerateFileSystemEntries(Path.GetDirectoryName(folder)).Any() Then Directory.Delete(Path.GetDirectoryName(folder))
            Directory.Delete(dir, True)
        End Try
    End Sub

    Private Shared Sub XmlConfigJob()
        Try
            Dim c As New Configuration.XmlConfig
            Assert.Equal(Reflection.Assembly.GetEntryAssembly().GetName().Name & "_v3", c.Product)
            Assert.Equal(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RENLAVO", c.Product, "Config.xml"), c.FilePath)
            Assert.True(File.Exists(c.FilePath))
            ' The values lie outside the Int32 or Int64 range where the type needs it, so each one
            ' must keep its own width through the text store.
            c.SetValue("s", "text") : c.SetValue("i", -5) : c.SetValue("u", 4000000000UI)
            c.SetValue("l", -9000000000L) : c.SetValue("ul", 18000000000000000000UL) : c.SetValue("b", True)
            Assert.Equal("text", c.GetString("s"))
            Assert.Equal(-5, c.GetInt32("i"))
            Assert.Equal(4000000000UI, c.GetUInt32("u"))
            Assert.Equal(-9000000000L, c.GetInt64("l"))
            Assert.Equal(18000000000000000000UL, c.GetUInt64("ul"))
            Assert.True(c.GetBoolean("b"))
            c.SetValue("s", "changed")
            Assert.Equal("changed", c.GetString("s"))
            ' Defaults are written back for a missing key and over text that does not parse.
            Assert.Equal(7, c.GetInt32("n", 7))
            Assert.Equal(7, c.GetInt32("n"))
            Assert.Equal("d", c.GetString("t", "d"))
            Assert.Equal("d", c.GetString("t"))
            ' "changed" does not parse as a UInt32, so the default 3 is returned and written over
            ' it as "3".
            Assert.Equal(3UI, c.GetUInt32("s", 3UI))
            Assert.Equal("3", c.GetString("s"))
            ' -5 does not parse as a Boolean, so the default False is returned and stored as
            ' "False".
            Assert.False(c.GetBoolean("i"))
            Assert.Equal("False", c.GetString("i"))
            ' "True" does not parse as an Int64, so 9 is returned.
            Assert.Equal(9L, c.GetInt64("b", 9L))
            Assert.Equal(8UL, c.GetUInt64("t", 8UL))
            Assert.Equal("8", c.GetString("t"))
            ' A broken file is recreated empty, and the read then stores its default.
            File.WriteAllText(c.FilePath, "<RENLAVO><Configuration>")
            Assert.Equal("again", c.GetString("s", "again"))
            Assert.Equal("again", c.GetString("s"))
            ' After the file is recreated, "i" is gone and the default of 0 comes back.
            Assert.Equal(0, c.GetInt32("i"))
            File.WriteAllText(c.FilePath, "junk")
            ' The first write after the junk content has to recover the file before the second
            ' write changes the same key.
            c.SetValue("x", 1)
            c.SetValue("x", 2)
            Assert.Equal(2, c.GetInt32("x"))
        Catch ex As Exception
            ' Only the message is passed on, in a plain Exception, so the failure can be carried
            ' back to the calling domain.
            Throw New Exception(ex.Message) ' xunit's own exceptions cannot cross domains
        End Try
    End Sub
End Class
