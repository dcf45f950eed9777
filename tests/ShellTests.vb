Imports RENLAVO.Utilities.Shell

Public Class ShellTests
    ''' <summary>
    ''' Byte arrays are copied whole and any other value is converted with CByte, so an argument
    ''' above 255 would throw OverflowException.
    ''' </summary>
    Private Shared Function Cat(ParamArray parts As Object()) As Byte()
        Dim all As New List(Of Byte)
        For Each p As Object In parts
            If TypeOf p Is Byte() Then all.AddRange(DirectCast(p, Byte())) Else all.Add(CByte(p))
        Next
        Return all.ToArray()
    End Function
    Private Shared Function Item(ParamArray parts As Object()) As ItemID
        Dim body As Byte() = Cat(parts)
        ' The little-endian UShort size prefix counts its own 2 bytes, so a 3-byte body gives a
        ' size of 5.
        Return New ItemID(Cat(System.BitConverter.GetBytes(CUShort(body.Length + 2)), body))
    End Function
    Private Shared Function Ansi(s As String) As Byte()
        ' ASCII text ending in a single zero byte.
        Return Cat(Encoding.ASCII.GetBytes(s), 0)
    End Function
    Private Shared Function Uni(s As String) As Byte()
        ' UTF-16 text ending in a two-byte zero terminator.
        Return Cat(Encoding.Unicode.GetBytes(s), 0, 0)
    End Function
    Private Shared Function Dos(d As Date) As Byte()
        ' Date sits in the low 16 bits and time in the high 16; seconds are halved, so only even
        ' seconds survive, which is why every test time uses even seconds. For example, 2020-05-06
        ' gives (40<<9)|(5<<5)|6 = 20646.
        Dim v As UInteger = CUInt(((d.Year - 1980) << 9) Or (d.Month << 5) Or d.Day) Or
            (CUInt((d.Hour << 11) Or (d.Minute << 5) Or (d.Second \ 2)) << 16)
        Return System.BitConverter.GetBytes(v)
    End Function
    ' &HBEEF0004 block; the name sits at the version-dependent offset from the version field.
    Private Shared Function Ext(version As Short, created As Date, accessed As Date, name As String) As Byte()
        ' Distance from the version field to the name: 18 for version 3, 36 for 7, 40 for 8, and
        ' 44 for any other version, such as 9.
        Dim nameAt As Integer = If(version = 3, 18, If(version = 7, 36, If(version = 8, 40, 44)))
        ' The header is 16 bytes: version, the four bytes of &HBEEF0004 stored little-endian, two
        ' DOS times and a two-byte offset; nameAt + 2 adds the block's own 2-byte size field.
        Dim head As Byte() = Cat(System.BitConverter.GetBytes(version), &H4, 0, &HEF, &HBE, Dos(created), Dos(accessed), nameAt + 2, 0)
        ' The zero filler is nameAt - 16 bytes, so the name starts exactly nameAt bytes after the
        ' version field; for version 3 that is 2 filler bytes.
        Dim block As Byte() = Cat(0, 0, head, New Byte(nameAt - head.Length - 1) {}, Uni(name), 0, 0)
        ' Only the low byte of the size is set and the second byte stays 0, so a block must stay
        ' under 256 bytes.
        block(0) = CByte(block.Length)
        Return block
    End Function
    ' File or folder entry: size, modified, attributes, short name (even-padded), extension block.
    Private Shared Function Entry(type As Byte, modified As Date, attr As FileAttributes, shortName As String, ext As Byte()) As ItemID
        Dim name As Byte() = Ansi(shortName)
        ' The terminated name is padded to an even length; "Windows" plus its zero is 8 bytes and
        ' stays as it is, while "SYSTEM32" plus its zero is 9 and becomes 10.
        If name.Length Mod 2 = 1 Then name = Cat(name, 0)
        ' Layout after the type: one zero byte, a 4-byte zero file size, the modified time, the
        ' attributes as a UShort, the short name, then the optional extension block.
        Return Item(type, 0, New Byte(3) {}, Dos(modified), System.BitConverter.GetBytes(CUShort(attr)), name, ext)
    End Function
    Private Shared Function RootItem(clsid As String) As ItemID
        ' A root item is the type &H1F, the folder id &H50 and the 16 bytes of the Guid, so its
        ' size field is 20.
        Return Item(&H1F, &H50, New Guid(clsid).ToByteArray())
    End Function

    <Fact>
    Public Sub RootMyComputerBuildsPathWithFileTimes()
        Dim t1 As New Date(2020, 5, 6, 7, 8, 10), t2 As New Date(2021, 2, 3, 4, 5, 6), t3 As New Date(2022, 12, 31, 23, 59, 58)
        ' The Windows entry has no extension block, so only its short name is available, and the
        ' &H77 item is of a type the path builder has to pass over.
        Dim items As New List(Of ItemID) From {
            RootItem(ShellFolder.CLSIDMyComputer),
            Item(&H2F, Ansi("C:\")),
            Entry(&H31, t1, FileAttributes.Directory, "Windows", New Byte() {}),
            Item(&H77, 1, 2, 3),
            Entry(&H31, t1, FileAttributes.Directory, "SYSTEM32", Ext(3, t1, t1, "System32")),
            Entry(&H32, t1, FileAttributes.Archive, "NOTEPAD.EXE", Ext(9, t2, t3, "notepad.exe"))}
        Dim root As New RootMyComputer(New ItemRootFolder(items(0)))
        root.ProcessItemIdList(items)
        ' The result takes the long names from the extension blocks ("System32", "notepad.exe")
        ' where present, the short name "Windows" where absent, and nothing from the &H77 item.
        Assert.Equal("C:\Windows\System32\notepad.exe", root.FullPath)
        ' The times and attributes all come from the last entry: the modified time from its own
        ' DOS field, and the created and accessed times t2 and t3 from its version-9 extension
        ' block.
        Assert.Equal(t1, root.LastModified)
        Assert.Equal(t2, root.Created)
        Assert.Equal(t3, root.Accessed)
        Assert.Equal(FileAttributes.Archive, root.Attributes)
    End Sub

    <Fact>
    Public Sub RootNetworkJoinsShareFolderAndFile()
        Dim t As New Date(2019, 1, 2, 3, 4, 6)
        Dim items As New List(Of ItemID) From {
            RootItem(ShellFolder.CLSIDNetworkComputersAndDevices),
            Item(&HC3, 1, &HC0, Ansi("\\server\share"), Ansi("Team files"), Ansi("a comment")),
            Entry(&H31, t, FileAttributes.Directory, "Docs", New Byte() {}),
            Entry(&H32, t, FileAttributes.ReadOnly, "A.TXT", Ext(8, t, t, "a.txt"))}
        Dim root As New RootNetworkComputersAndDevices(New ItemRootFolder(items(0)))
        root.ProcessItemIdList(items)
        ' The share location replaces a drive as the root, and the file part still uses the long
        ' name from the extension block.
        Assert.Equal("\\server\share\Docs\a.txt", root.FullPath)
        Assert.Equal("Share", root.NetworkType)
        Assert.Equal("Team files", root.Description)
        Assert.Equal(FileAttributes.ReadOnly, root.Attributes)
    End Sub

    Private Shared Function UriItem(url As String, fragment As String) As ItemID
        Dim extra As Byte() = If(fragment Is Nothing, New Byte() {}, Uni(fragment))
        ' Layout: type &H61, flag &H80, an Int32 code page, the terminated UTF-16 URL, the
        ' optional fragment bytes, then an Int16 giving the fragment's byte count at the very end.
        Return Item(&H61, &H80, System.BitConverter.GetBytes(65001), Uni(url), extra, System.BitConverter.GetBytes(CShort(extra.Length)))
    End Function

    <Fact>
    Public Sub RootInternetExplorerGivesUrlWithFragment()
        Dim items As New List(Of ItemID) From {RootItem(ShellFolder.CLSIDInternetExplorer), UriItem("http://example.com/page", "#top")}
        Dim root As New RootInternetExplorer(New ItemRootFolder(items(0)))
        root.ProcessItemIdList(items)
        ' The fragment is appended directly to the URL, with no separator added.
        Assert.Equal("http://example.com/page#top", root.FullPath)
        Assert.Equal(65001, root.CodePage)
    End Sub

    <Fact>
    Public Sub ItemUriWithoutExtraDataHasNoFragment()
        Dim uri As New ItemUri(Nothing)
        ' Read straight from the item's data without a root; the trailing length of 0 means no
        ' fragment bytes.
        uri.ReadFrom(UriItem("http://example.com/", Nothing).Data)
        Assert.Equal("http://example.com/", uri.Url)
        ' The missing fragment comes back as an empty string, not Nothing.
        Assert.Equal("", uri.Fragment)
        Assert.Equal(CByte(&H80), uri.Flag)
    End Sub

    <Fact>
    Public Sub ItemRootFolderReadsClsidAndRejectsBadItems()
        Dim folder As New ItemRootFolder(RootItem(ShellFolder.CLSIDMyComputer))
        Assert.Equal(ShellFolder.CLSIDMyComputer, folder.ClsId.ToString())
        Assert.Equal(CByte(&H50), folder.FolderId)
        Assert.Equal(CByte(&H1F), folder.Id)
        ' An item with only its size field and no body throws ArgumentNullException.
        Assert.Throws(Of ArgumentNullException)(Function() New ItemRootFolder(New ItemID(New Byte() {0, 0})))
        ' A body too short to hold the 16-byte Guid throws ArgumentOutOfRangeException.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New ItemRootFolder(Item(&H1F, &H50, 1, 2)))
        ' This item has enough bytes but the wrong type byte, so only the type check can reject
        ' it.
        Dim wrong As ItemID = Item(&H77, &H50, New Byte(15) {})
        Assert.Equal(CType(&H77, ItemIDType), wrong.Type)
        Assert.Throws(Of InvalidDataException)(Function() New ItemRootFolder(wrong))
    End Sub

    <Fact>
    Public Sub ItemVolumeNameReadsNameAndKeepsRest()
        Dim volume As New ItemVolumeName(Nothing)
        ' The reader stops after the terminated ASCII name and keeps the remaining bytes 9 and 8
        ' as Data.
        volume.ReadFrom(Item(&H2F, Ansi("D:\"), 9, 8).Data)
        Assert.Equal("D:\", volume.Name)
        Assert.Equal(New Byte() {9, 8}, volume.Data)
    End Sub

    <Fact>
    Public Sub LongFileNameDataReadsEachVersionAndChecksOffset()
        Dim c As New Date(2018, 3, 4, 5, 6, 8), a As New Date(2018, 9, 10, 11, 12, 14)
        ' Runs each version-dependent name offset that Ext produces, with even-second times so
        ' that the DOS encoding keeps them exact.
        For Each v As Short In {3, 7, 8, 9}
            Dim lfn As New LongFileNameData(2)
            lfn.ReadFrom(New BinaryReader(New MemoryStream(Ext(v, c, a, "Long name " & v))))
            Assert.Equal("Long name " & v, lfn.Name)
            Assert.Equal(c, lfn.Created)
            Assert.Equal(a, lfn.Accessed)
            Assert.Equal(CInt(v), lfn.Version)
        Next
        Dim bad As New LongFileNameData(10)
        ' The same reader built with 10 instead of 2 rejects a 21-byte all-zero block with
        ' ArgumentOutOfRangeException.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() bad.ReadFrom(New BinaryReader(New MemoryStream(New Byte(20) {}))))
    End Sub
End Class
