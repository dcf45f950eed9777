Imports RENLAVO.Utilities.Converters
Imports RENLAVO.Utilities.Helpers
Imports RENLAVO.Utilities.Patterns

Public Class HelpersTests

    ''' <summary>
    ''' The constructor is private, yet Instance is still expected to create the object.
    ''' </summary>
    Public Class OnlyOne
        Inherits SingletonBase(Of OnlyOne)
        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' No parameterless constructor exists, so reading Instance must throw MissingMethodException.
    ''' </summary>
    Public Class NoDefault
        Inherits SingletonBase(Of NoDefault)
        Public Sub New(x As Integer)
        End Sub
    End Class

    <Fact>
    Public Sub ArrayHelperConcatAndRemoveInitialNull()
        Dim a As Byte() = {1, 2, 3}
        Assert.Equal(New Byte() {1, 2, 3, 4, 5}, ArrayHelper.Concat(a, New Byte() {4, 5}))
        ' When one side is Nothing the other array itself is returned; both Nothing gives Nothing.
        Assert.Same(a, ArrayHelper.Concat(Nothing, a))
        Assert.Null(ArrayHelper.Concat(Nothing, Nothing))
        ' Only one leading zero is removed; a lone zero leaves an empty array, and an array
        ' without a leading zero comes back as the same instance.
        Assert.Equal(New Byte() {65, 0}, ArrayHelper.RemoveInitialNullByte(New Byte() {0, 65, 0}))
        Assert.Empty(ArrayHelper.RemoveInitialNullByte(New Byte() {0}))
        Assert.Same(a, ArrayHelper.RemoveInitialNullByte(a))
    End Sub

    <Fact>
    Public Sub ConvertNullableValues()
        ' Nothing gives an empty Nullable rather than 0.
        Assert.False(ConvertNullable.ToInt32(Nothing).HasValue)
        Assert.Equal(5, ConvertNullable.ToInt32("5"))
        ' 5.2 is converted to 5.
        Assert.Equal(5L, ConvertNullable.ToInt64(5.2))
        Assert.Equal(CShort(-3), ConvertNullable.ToInt16(-3))
        Assert.Equal(7UL, ConvertNullable.ToUInt64(7))
        Assert.Equal(7UI, ConvertNullable.ToUInt32(7))
        Assert.Equal(CUShort(7), ConvertNullable.ToUInt16(7))
        Assert.Equal(True, ConvertNullable.ToBoolean(1))
        Dim g = Guid.NewGuid()
        Assert.Equal(g, ConvertNullable.ToGuid(g).Value)
        Assert.Equal(#1/2/2000#, ConvertNullable.ToDateTime(#1/2/2000#).Value)
        Assert.Equal(2.5, ConvertNullable.ToDouble(2.5))
        Assert.False(ConvertNullable.ToDouble(Nothing).HasValue)
        ' An unparseable string throws instead of giving an empty value.
        Assert.Throws(Of InvalidCastException)(Sub() ConvertNullable.ToInt32("x"))
    End Sub

    <Fact>
    Public Sub SingletonBaseGivesOneInstance()
        Assert.NotNull(OnlyOne.Instance)
        Assert.Same(OnlyOne.Instance, OnlyOne.Instance)
        ' The exception surfaces when Instance is first read.
        Assert.Throws(Of MissingMethodException)(Sub() NoDefault.Instance.ToString())
    End Sub

    <Fact>
    Public Sub GuidInformationVersion1()
        ' Version 1: 2020-01-01 00:00 UTC, clock sequence &H1234, node 01-23-45-67-89-AB.
        Dim g As New GuidInformation("a747c000-2c29-11ea-9234-0123456789ab")
        ' Variant 2 is the RFC 4122 layout.
        Assert.Equal(2US, g.ReservedVariant)
        Assert.Equal(1US, g.Version)
        Assert.Equal(New DateTime(2020, 1, 1), g.Time)
        Assert.Equal(&H1234US, g.ClockSequence)
        Assert.Equal("01-23-45-67-89-AB", g.Node)
        Assert.True(g.Multicast)
        Assert.Equal("{A747C000-2C29-11EA-9234-0123456789AB}", g.ToString())
        ' For a version 4 GUID, Node is "" and Time is Date.MinValue, since neither applies.
        g = New GuidInformation(New Guid("a747c000-2c29-41ea-9234-0023456789ab"))
        Assert.Equal(4US, g.Version)
        Assert.Equal("", g.Node)
        Assert.Equal(Date.MinValue, g.Time)
        ' Unparseable text gives "{}" and a Node of Nothing.
        g = New GuidInformation("nope")
        Assert.Equal("{}", g.ToString())
        Assert.Null(g.Node)
    End Sub

    <Fact>
    Public Sub OperatingSystemNames()
        Assert.Equal("Windows 2000", OperatingSystem.GetOSNameFromVersion(5, 0))
        Assert.Equal("Windows XP", OperatingSystem.GetOSNameFromVersion(5, 1))
        Assert.Equal("Windows 7", OperatingSystem.GetOSNameFromVersion(6, 1))
        Assert.Equal("Windows 8.1", OperatingSystem.GetOSNameFromVersion(6, 3))
        Assert.Equal("Windows 10", OperatingSystem.GetOSNameFromVersion(10, 0))
        ' Versions outside the known pairs give "Unknown Windows".
        Assert.Equal("Unknown Windows", OperatingSystem.GetOSNameFromVersion(6, 4))
        Assert.Equal("Unknown Windows", OperatingSystem.GetOSNameFromVersion(4, 0))
    End Sub

    <Fact>
    Public Sub PropertySetEntryText()
        Dim e As New PropertySetEntry With {.FMTID = New Guid("f29f85e0-4ff9-1068-ab91-08002b27b3d9"), .Offset = 48}
        Assert.Equal("FMTID: f29f85e0-4ff9-1068-ab91-08002b27b3d9 Offset: 48", e.ToString())
    End Sub

End Class
