Imports System.Drawing
Imports RENLAVO.Utilities.Serialization

Public Class SerializationTests
    Private Shared Function AllKinds() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"", Nothing}, {"b", True}, {"y", CByte(7)}, {"ya", New Byte() {1, 2}}, {"c", "é"c}, {"ca", "ab".ToCharArray},
            {"t", New Date(2020, 1, 2, 3, 4, 5)}, {"m", 1.5D}, {"d", 2.5R}, {"i16", CShort(-3)}, {"i", 42}, {"ia", New Integer() {1, 2}},
            {"l", 5L}, {"la", New Long() {6L}}, {"sb", CSByte(-1)}, {"f", 1.25F}, {"s", "x"}, {"sa", New String() {"p", "q"}},
            {"u16", CUShort(9)}, {"u32", 10UI}, {"u64", 11UL}, {"g", Guid.NewGuid},
            {"lst", New List(Of Object) From {1, "a", Nothing, New List(Of Object) From {2}}},
            {"ds", New Dictionary(Of String, Object) From {{"k", New Dictionary(Of Integer, Object) From {{3, "v"}}}}},
            {"di", New Dictionary(Of Integer, Object) From {{4, 1.5R}}}}
    End Function

    ''' <summary>
    ''' Serializes the full value set under string keys, reads it back and checks that every entry
    ''' survives and that the buffer reports its key kind; the same set is then reused under integer
    ''' keys.
    ''' </summary>
    <Fact>
    Public Sub DictionarySerializerRoundTripsBothKeyKinds()
        Dim src = AllKinds()
        ' src is built only once, so the random Guid inside it is the same value that the round
        ' trip must reproduce.
        Dim buf = DictionarySerializer.Serialize(src)
        Dim rs As Dictionary(Of String, Object) = Nothing
        DictionarySerializer.Deserialize(buf, rs)
        ' Assert.Equal compares the two dictionaries entry by entry, so nested lists and
        ' dictionaries must come back with equal contents, not just equal counts.
        Assert.Equal(src, rs)
        Assert.Equal(DictionaryType.StringKey, DictionarySerializer.GetDictionaryType(buf))

        ' The element index minus 5 becomes the key, so the 25 values get integer keys from -5 to
        ' 19, which include negative keys and zero.
        Dim isrc = src.Values.Select(Function(v, i) New KeyValuePair(Of Integer, Object)(i - 5, v)).ToDictionary(Function(p) p.Key, Function(p) p.Value)
        Dim ibuf = DictionarySerializer.Serialize(isrc)
        Dim ri As Dictionary(Of Integer, Object) = Nothing
        DictionarySerializer.Deserialize(ibuf, ri)
        Assert.Equal(isrc, ri)
        Assert.Equal(DictionaryType.IntegerKey, DictionarySerializer.GetDictionaryType(ibuf))
        ' A short arbitrary buffer yields Unknown instead of an exception.
        Assert.Equal(DictionaryType.Unknown, DictionarySerializer.GetDictionaryType({1, 0, 0}))

        ' The stored key kind is checked against the target dictionary type, so reading a
        ' string-keyed buffer into an integer-keyed dictionary (and the reverse) fails with
        ' InvalidDataException.
        Assert.Throws(Of InvalidDataException)(Sub() DictionarySerializer.Deserialize(buf, ri))
        Assert.Throws(Of InvalidDataException)(Sub() DictionarySerializer.Deserialize(ibuf, rs))
    End Sub

    <Fact>
    Public Sub DictionarySerializerEmptyAndCorrupt()
        ' An empty dictionary of either key kind serializes to Nothing, not to a header-only
        ' buffer.
        Assert.Null(DictionarySerializer.Serialize(New Dictionary(Of String, Object)))
        Assert.Null(DictionarySerializer.Serialize(New Dictionary(Of Integer, Object)))
        Dim rs As Dictionary(Of String, Object) = Nothing
        ' An eight-byte buffer of 2 followed by zeros leaves rs as Nothing rather than producing
        ' an empty dictionary.
        DictionarySerializer.Deserialize({2, 0, 0, 0, 0, 0, 0, 0}, rs)
        Assert.Null(rs)
        ' tag, count, key "a", kind VByteArray, then the byte count at offset 14
        Dim buf = DictionarySerializer.Serialize(New Dictionary(Of String, Object) From {{"a", New Byte() {1, 2}}})
        ' The count now claims 3 bytes, but only 2 follow it, so the reader must run short and
        ' report InvalidDataException instead of an end-of-stream error.
        buf(14) = 3
        Assert.Throws(Of InvalidDataException)(Sub() DictionarySerializer.Deserialize(buf, rs))
        ' A second corruption, at offset 17, must also surface as InvalidDataException rather than
        ' as any other exception type.
        buf(17) = &H80
        Assert.Throws(Of InvalidDataException)(Sub() DictionarySerializer.Deserialize(buf, rs))
    End Sub

    ''' <summary>
    ''' Lets each builder below write its fields in order with BinaryWriter, which writes integers
    ''' little-endian, and returns the bytes produced; ToArray runs before the Using block disposes
    ''' the stream.
    ''' </summary>
    Private Shared Function Bytes(write As Action(Of BinaryWriter)) As Byte()
        Using ms As New MemoryStream, w As New BinaryWriter(ms)
            write(w)
            Return ms.ToArray
        End Using
    End Function

    ' One serialized property value: size, id, reserved byte, type, padding, value.
    Private Shared Function Prop(id As Integer, type As Short, data As Byte()) As Byte()
        ' The 13-byte overhead is 4 (size) + 4 (id) + 1 (reserved) + 2 (type) + 2 (padding); for
        ' example, Prop(3, 3, {7, 0, 0, 0}) is 17 bytes long and begins with 17.
        Return Bytes(Sub(w)
                         w.Write(13 + data.Length) : w.Write(id) : w.Write(CByte(0)) : w.Write(type) : w.Write(CShort(0)) : w.Write(data)
                     End Sub)
    End Function

    Private Shared Function Storage(fmt As Guid, ParamArray props As Byte()()) As Byte()
        Dim body = props.SelectMany(Function(p) p).ToArray
        Return Bytes(Sub(w)
                         ' The 28-byte overhead is 4 (size) + 4 (fixed marker) + 16 (format Guid)
                         ' + the closing 4-byte zero, so a storage with no properties is exactly
                         ' 28 bytes.
                         w.Write(28 + body.Length) : w.Write(&H53505331) : w.Write(fmt.ToByteArray) : w.Write(body) : w.Write(0)
                     End Sub)
    End Function

    <Fact>
    Public Sub SerializedPropertyStoreReadsStorages()
        Dim g1 = Guid.NewGuid, g2 = Guid.NewGuid
        ' The value is a length of 3, matching the three UTF-16 characters including the
        ' terminator, followed by 6 bytes of text and 2 zero bytes, 12 bytes in all; the expected
        ' value is "ab" with the terminator removed.
        Dim str = Bytes(Sub(w)
                            w.Write(3) : w.Write(Encoding.Unicode.GetBytes("ab" & ChrW(0))) : w.Write(CShort(0))
                        End Sub)
        ' Three storages follow one another: g1 with a string and a type-3 integer, an empty
        ' storage with a fresh Guid, and g2 with a type &H41 property ahead of two readable ones;
        ' a 4-byte zero ends the list.
        Dim body = Storage(g1, Prop(2, &H1F, str), Prop(3, 3, {7, 0, 0, 0})).
            Concat(Storage(Guid.NewGuid)).
            Concat(Storage(g2, Prop(4, &H41, {1, 0, 0, 0, 9, 0, 0, 0}), Prop(5, &H1F, str), Prop(6, 3, {8, 0, 0, 0}))).
            Concat({0, 0, 0, 0}).ToArray
        ' The store reads a leading Int32 with the total body length, then the storages; 1252 is
        ' passed as the code page argument.
        Dim store As New SerializedPropertyStore(New BinaryReader(New MemoryStream(Bytes(Sub(w)
                                                                                               w.Write(body.Length) : w.Write(body)
                                                                                           End Sub))), 1252)
        Assert.False(store.IsError)
        ' Only two storages are listed, so the empty storage in the middle is not kept.
        Assert.Equal(2, store.PropertyStorage.Count)
        Assert.Equal(g1, store.PropertyStorage(0).FormatId)
        Assert.Equal(New Dictionary(Of UInteger, Object) From {{2UI, "ab"}, {3UI, 7}}, store.PropertyStorage(0).Properties)
        Assert.Equal(g2, store.PropertyStorage(1).FormatId)
        ' Property 4 of type &H41 is absent, so it is skipped while properties 5 and 6 after it
        ' are still read.
        Assert.Equal(New Dictionary(Of UInteger, Object) From {{5UI, "ab"}, {6UI, 8}}, store.PropertyStorage(1).Properties)

        ' Both inputs are all zeros: a 41-byte stream sets IsError and a 42-byte stream does not,
        ' which fixes the length threshold.
        Assert.True(New SerializedPropertyStore(New BinaryReader(New MemoryStream(New Byte(40) {})), 0).IsError)
        Assert.False(New SerializedPropertyStore(New BinaryReader(New MemoryStream(New Byte(41) {})), 0).IsError)
    End Sub

    <Fact>
    Public Sub ConvertColorRoundTrip()
        Dim c = Color.FromArgb(10, 20, 30, 40)
        ' FromColor turns the color into a string that ToColor parses back, and alpha must survive
        ' the round trip.
        Assert.Equal(c, Serialization.Convert.ToColor(Serialization.Convert.FromColor(c)))
        Assert.Equal(Color.White, Serialization.Convert.ToColor(""))
        ' Empty text, or any field that does not parse, falls back to White instead of throwing.
        Assert.Equal(Color.White, Serialization.Convert.ToColor("1|x|3|4"))
    End Sub
End Class
