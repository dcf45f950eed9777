Imports RENLAVO.Utilities.OLE

Public Class OLETests

    ' Joins the parts little-endian: Byte() as is, Integer, Short, Long, Guid, String (bytes of code page 1252).
    Private Shared Function Bytes(ParamArray parts As Object()) As Byte()
        Dim ms As New MemoryStream, w As New BinaryWriter(ms)
        For Each p In parts
            If TypeOf p Is String Then p = Encoding.GetEncoding(1252).GetBytes(CStr(p))
            If TypeOf p Is Guid Then p = CType(p, Guid).ToByteArray
            ' p is an Object, so w.Write binds late on the runtime type: a CByte writes 1 byte, a
            ' CShort 2, an Integer 4 and a Long 8.
            If TypeOf p Is Byte() Then w.Write(CType(p, Byte())) Else w.Write(p)
        Next
        Return ms.ToArray
    End Function

    ' One property set: pairs of id and value bytes, each value padded to 4 bytes.
    Private Shared Function PSet(ParamArray props As Object()) As Byte()
        ' n counts the id/value pairs.
        Dim n = props.Length \ 2, values As New List(Of Byte), entries As New List(Of Byte)
        For i = 0 To n - 1
            ' Offsets count from the set's start: 8 header bytes, 8 bytes for each entry, then the
            ' values so far. The first of 2 properties sits at 24.
            entries.AddRange(Bytes(props(2 * i), 8 + 8 * n + values.Count))
            values.AddRange(CType(props(2 * i + 1), Byte()))
            ' Each value is padded to a 4-byte boundary before the next offset is taken.
            Do While values.Count Mod 4 <> 0 : values.Add(0) : Loop
        Next
        ' The set opens with its total size and the property count.
        Return Bytes(8 + 8 * n + values.Count, n).Concat(entries).Concat(values).ToArray
    End Function

    Private Shared Function Entry(name As String, nameLength As Short, type As Byte, ids As Integer) As Byte()
        ' The name field is 64 bytes of UTF-16, zero-filled.
        Dim nm(63) As Byte
        Encoding.Unicode.GetBytes(name).CopyTo(nm, 0)
        ' 64 + 2 + 1 + 1 + 12 + 16 + 4 + 8 + 8 + 4 + 8 = 128 bytes, one directory entry. Times are
        ' ticks since 1601, which is the FILETIME unit; color byte 1 is read as black.
        Return Bytes(nm, nameLength, type, CByte(1), ids, ids + 1, ids + 2, New Guid("00112233-4455-6677-8899-aabbccddeeff"),
                     0, (New Date(2020, 1, 2, 3, 4, 5) - New Date(1601, 1, 1)).Ticks, 0L, 7, 4096L)
    End Function

    <Fact>
    Public Sub DirectoryEntryRead()
        ' Name length 40 is 20 UTF-16 characters: ChrW(5) plus 18 letters plus the NUL. The second
        ' entry's length of 0 is out of range.
        Dim ms As New MemoryStream(Bytes(Entry(ChrW(5) & "SummaryInformation", 40, 2, 3), Entry("Props", 0, 4, 1)))
        Dim e As New DirectoryEntry
        ' Each Read consumes one 128-byte entry, so the next Read starts at the second entry.
        e.Read(ms)
        Assert.Equal(ChrW(5) & "SummaryInformation", e.Name)
        Assert.Equal(STGType.Stream, e.Type)
        Assert.Equal(DEColor.Black, e.ColorFlag)
        Assert.Equal({3, 4, 5}, {e.LeftSiblingID, e.RightSiblingID, e.ChildID})
        Assert.Equal(New Guid("00112233-4455-6677-8899-aabbccddeeff"), e.CLSID)
        Assert.Equal(New Date(2020, 1, 2, 3, 4, 5), e.DateCreated)
        ' A zero modification time gives Date.MinValue.
        Assert.Equal(Date.MinValue, e.DateModified)
        Assert.Equal(7, e.SectorID)
        Assert.Equal(4096L, e.StreamLength)
        ' The leading ChrW(5) marks a property set; GetPropertySetName drops it.
        Assert.True(e.IsPropertySet)
        Assert.Equal("SummaryInformation", e.GetPropertySetName)
        Assert.Equal("STREAM Name: '" & ChrW(5) & "SummaryInformation' Sector: 7", e.ToString)

        ' Second entry: Property type drops its tree links; a name length out of range trims the nulls.
        e = New DirectoryEntry
        ' This entry's type 4 is read as Property.
        e.Read(ms)
        Assert.Equal(STGType.Property, e.Type)
        Assert.Equal({-1, -1, -1}, {e.LeftSiblingID, e.RightSiblingID, e.ChildID})
        Assert.Equal("Props", e.Name)
        Assert.False(e.IsPropertySet)
        Assert.Equal("", e.GetPropertySetName)
        Assert.Equal("STORAGE Name: 'Props' Sector: 7", e.ToString)
    End Sub

    Private Shared ReadOnly DocSummary As New Guid("d5cdd502-2e9c-101b-9397-08002b2cf9ae")
    Private Shared ReadOnly UserDefined As New Guid("d5cdd505-2e9c-101b-9397-08002b2cf9ae")

    ''' <summary>
    ''' -2 is written as FE FF, the byte-order mark. The header is 28 bytes, and two FMTID/offset
    ''' pairs of 20 bytes each put the first set at 68.
    ''' </summary>
    Private Shared Function Store(version As Short, count As Integer, set1 As Byte(), set2 As Byte()) As Byte()
        Return Bytes(CShort(-2), version, CByte(5), CByte(1), CShort(2), Guid.Empty, count,
                     DocSummary, 68, UserDefined, 68 + set1.Length, set1, set2)
    End Function

    <Fact>
    Public Sub PropertySetStoreReadsTwoSets()
        ' VARENUM types: 2 is VT_I2, 19 VT_UI4, 30 VT_LPSTR (length 5 includes the NUL), &H101E a
        ' vector of VT_LPSTR, &H100C a vector of variants, 11 VT_BOOL.
        Dim set1 = PSet(1, Bytes(2, CShort(1252)), &H80000000, Bytes(19, 1033),
                        2, Bytes(30, 5, "Caf" & ChrW(&HE9) & vbNullChar),
                        3, Bytes(&H101E, 2, 2, "A" & vbNullChar, 3, "Bc" & vbNullChar),
                        4, Bytes(&H100C, 2, 30, 3, "Hd" & vbNullChar, 3, 5),
                        5, Bytes(11, CShort(-1)))
        ' 31 is VT_LPWSTR counted in characters, 3 VT_I4, 64 VT_FILETIME, 72 VT_CLSID, 65 VT_BLOB
        ' with a byte length, 19 VT_UI4.
        Dim set2 = PSet(2, Bytes(31, 3, Encoding.Unicode.GetBytes("Hi" & vbNullChar)),
                        3, Bytes(3, -7),
                        4, Bytes(64, (New Date(2021, 5, 6) - New Date(1601, 1, 1)).Ticks),
                        5, Bytes(72, DocSummary),
                        6, Bytes(65, 3, New Byte() {9, 8, 7}),
                        7, Bytes(19, -1))
        Dim s As New PropertySetStore
        ' ReadFrom is given a byte array here and a stream in the tests below.
        s.ReadFrom(Store(0, 2, set1, set2))
        Assert.Equal(2, s.PropertySets.Count)
        Dim p1 = s.PropertySets(0), p2 = s.PropertySets(1)
        Assert.Equal(DocSummary, p1.FMTID)
        Assert.Equal("Document Summary Information", p1.DisplayName)
        Assert.Equal("Unknown", p2.DisplayName)
        Assert.Equal(1252, p1.CodePage)
        Assert.Equal(1033, p1.LCID)
        Assert.Equal(set1.Length, p1.Length)
        ' Ids 1 and &H80000000 are absent from the keys: they fill CodePage and LCID instead.
        Assert.Equal({2, 3, 4, 5}, p1.Properties.Keys.ToArray)
        Assert.Equal("Café", p1.Properties(2).Data)
        Assert.Equal({"A", "Bc"}, CType(p1.Properties(3).Data, String()))
        ' The string inside the variant vector keeps its trailing NUL, while the plain VT_LPSTR at
        ' id 2 is returned without it.
        Assert.Equal({"Hd" & vbNullChar, 5}, CType(p1.Properties(4).Data, Object()))
        ' VT_BOOL -1 reads as True.
        Assert.Equal(True, p1.Properties(5).Data)
        Assert.Equal(VarType.VT_BOOL, p1.Properties(5).Type)
        Assert.Equal("Hi", p2.Properties(2).Data)
        Assert.Equal(-7, p2.Properties(3).Data)
        Assert.Equal(New Date(2021, 5, 6), p2.Properties(4).Data)
        Assert.Equal(DocSummary, p2.Properties(5).Data)
        Assert.Equal(New Byte() {9, 8, 7}, CType(p2.Properties(6).Data, Byte()))
        ' -1 stored as VT_UI4 reads as UInteger.MaxValue.
        Assert.Equal(UInteger.MaxValue, p2.Properties(7).Data)
    End Sub

    <Fact>
    Public Sub PropertySetStoreRejectsBadStreams()
        Dim ok = PSet(3, Bytes(3, 1))
        Dim bad = Sub(b As Byte()) Assert.Throws(Of InvalidPropertySetExeception)(Sub() Call New PropertySetStore().ReadFrom(New MemoryStream(b)))
        Dim badOrder = Store(0, 1, ok, ok)
        ' Changing the first two bytes to FF FE breaks the byte-order mark, which must then be
        ' rejected.
        badOrder(0) = &HFF : badOrder(1) = &HFE
        bad(badOrder)
        ' Version 2 is rejected with this exact message; versions 0 and 1 are accepted above and
        ' below.
        Dim ex = Assert.Throws(Of InvalidPropertySetExeception)(Sub() Call New PropertySetStore().ReadFrom(Store(2, 1, ok, ok)))
        Assert.Equal("'2' is not a legal version number.", ex.Message)
        ' A set count of 0 is rejected, and so is 3 when only two FMTID/offset pairs follow.
        bad(Store(1, 0, ok, ok))
        bad(Store(1, 3, ok, ok))
        ' Raw bytes rather than PSet: a set size of 16 with a property count of 1000.
        bad(Store(1, 1, Bytes(16, 1000), ok))                         ' property count past the data
        bad(Store(1, 1, PSet(2, Bytes(30, 1000, "x")), ok))           ' string length past the data
        bad(Store(1, 1, PSet(2, Bytes(&H101E, -1)), ok))              ' negative vector count
        bad(Store(1, 1, PSet(2, Bytes(31, 600, "xy")), ok))           ' wide string length past the data
    End Sub

End Class
