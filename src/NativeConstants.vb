''' <summary>
''' Windows API constants used with NativeMethods.
''' </summary>
Friend NotInheritable Class NativeConstants

    ''' <summary>
    ''' CreateFile arguments DiskStream uses: read-only access, and sharing with readers and writers
    ''' so that a disk already in use still opens. OPEN_EXISTING opens only a device or file that
    ''' exists.
    ''' </summary>
    Friend Const GENERIC_READ As UInteger = &H80000000UI
    Friend Const FILE_SHARE_READ As UInteger = &H1
    Friend Const FILE_SHARE_WRITE As UInteger = &H2
    Friend Const OPEN_EXISTING As UInteger = 3

    ''' <summary>DeviceIoControl codes.</summary>
    Friend Enum EIoControlCode As UInteger
        ''' <summary>IOCTL_DISK_GET_DRIVE_GEOMETRY</summary>
        DiskGetDriveGeometry = &H70000
        ''' <summary>IOCTL_DISK_GET_LENGTH_INFO</summary>
        DiskGetLengthInfo = &H7405C
        ''' <summary>FSCTL_SET_SPARSE</summary>
        FsctlSetSparse = &H900C4
    End Enum

    ''' <summary>
    ''' The private constructor means the class is never instantiated; it holds only constants.
    ''' </summary>
    Private Sub New()
    End Sub

End Class
