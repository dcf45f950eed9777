''' <summary>
''' The library's display texts.
''' </summary>
Public Class Strings

    ''' <summary>{0} is the disk's index, {1} its caption.</summary>
    Public Const Devices_SearchForDevicesWindow_Win32Disk_Description As String = "Disk {0}: {1}"

    Public Class WindowsNames
        Public Const Windows2000 As String = "Windows 2000"
        Public Const WindowsXP As String = "Windows XP"
        Public Const WindowsServer2003 As String = "Windows Server 2003"
        Public Const WindowsVista As String = "Windows Vista"
        Public Const Windows7 As String = "Windows 7"
        Public Const Windows8 As String = "Windows 8"
        Public Const Windows8_1 As String = "Windows 8.1"
        Public Const Windows10 As String = "Windows 10"
        Public Const UnknownWindows As String = "Unknown Windows"
    End Class

End Class
