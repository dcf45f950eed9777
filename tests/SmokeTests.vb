Public Class SmokeTests
    <Fact>
    Public Sub OperatingSystemNamesWindows7()
        Assert.Equal(RENLAVO.Utilities.Strings.WindowsNames.Windows7, RENLAVO.Utilities.OperatingSystem.GetOSNameFromVersion(6, 1))
    End Sub
End Class
