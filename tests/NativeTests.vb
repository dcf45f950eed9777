Imports RENLAVO.Utilities.Components
Imports RENLAVO.Utilities.Extensions

Public Class NativeTests
    <Fact>
    Public Sub FileStreamReadAllBytesAndIsSparse()
        Dim file = Path.GetTempFileName()
        ' 251 is prime, so the byte pattern does not repeat on any power-of-two block boundary.
        Dim data = Enumerable.Range(0, 70000).Select(Function(i) CByte(i Mod 251)).ToArray()
        IO.File.WriteAllBytes(file, data)
        Try
            Using fs As New FileStream(file, FileMode.Open)
                ' The read after seeking to 100 still returns the whole file, so ReadAllBytes
                ' starts from the beginning.
                fs.Seek(100, SeekOrigin.Begin)
                Assert.Equal(data, fs.ReadAllBytes())
                ' SetSparse needs kernel32; an ordinary file written here is not sparse.
                Assert.False(fs.IsSparse())
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub FolderBrowserSupportedPlatform()
        ' Expected only on Windows NT with major version 6 or later.
        Assert.Equal(Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.Major >= 6, FolderBrowserNative.IsSupportedPlatform())
    End Sub
End Class
