' Plain property bags mirror the WMI disk classes: one for a physical drive, one for a partition,
' and one pairing a drive with a partition. They hold no logic beyond ToString, so whatever fills
' them sets every value. A property left unset keeps its type default: Nothing for strings and
' arrays, zero for numbers, False for flags and the minimum Date for InstallDate.
Namespace Devices
''' <summary>
'''     An extraction of Win32_DiskDrive and Win32_DiskDriveToDiskPartition information from WMI.
''' </summary>
Public Class Win32DiskDrive
    Public Property Availability As UShort
    Public Property BytesPerSector As UInt32
    ''' <summary>
    ''' Capabilities and CapabilityDescriptions are separate arrays. Nothing in this class keeps
    ''' their lengths in step or checks them for Nothing.
    ''' </summary>
    Public Property Capabilities As UInt16()
    Public Property CapabilityDescriptions As String()
    Public Property Caption As String
    Public Property CompressionMethod As String
    Public Property ConfigManagerErrorCode As UInt32
    Public Property ConfigManagerUserConfig As Boolean
    Public Property CreationClassName As String
    Public Property DefaultBlockSize As UInt64
    Public Property Description As String
    Public Property DeviceID As String
    Public Property ErrorCleared As Boolean
    Public Property ErrorDescription As String
    Public Property ErrorMethodology As String
    Public Property FirmwareRevision As String
    Public Property Index As UInt32
    Public Property InstallDate As Date
    Public Property InterfaceType As String
    Public Property LastErrorCode As UInt32
    Public Property Manufacturer As String
    Public Property MaxBlockSize As UInt64
    Public Property MaxMediaSize As UInt64
    Public Property MediaLoaded As Boolean
    Public Property MediaType As String
    Public Property MinBlockSize As UInt64
    Public Property Model As String
    Public Property Name As String
    Public Property NeedsCleaning As Boolean
    Public Property NumberOfMediaSupported As UInt32
    Public Property Partitions As UInt32
    Public Property PNPDeviceID As String
    Public Property PowerManagementCapabilities As UInt16()
    Public Property PowerManagementSupported As Boolean
    Public Property SCSIBus As UInt32
    Public Property SCSILogicalUnit As UInt16
    Public Property SCSIPort As UInt16
    Public Property SCSITargetId As UInt16
    Public Property SectorsPerTrack As UInt32
    Public Property SerialNumber As String
    Public Property Signature As UInt32
    Public Property Size As UInt64
    Public Property Status As String
    Public Property StatusInfo As UInt16
    Public Property SystemCreationClassName As String
    Public Property SystemName As String
    Public Property TotalCylinders As UInt64
    Public Property TotalHeads As UInt32
    Public Property TotalSectors As UInt64
    Public Property TotalTracks As UInt64
    Public Property TracksPerCylinder As UInt32

    ''' <summary>
    ''' Index fills the first placeholder of the resource format string and Caption the second. A
    ''' drive with Index 0 therefore shows as 0 plus its caption, laid out however the resource text
    ''' orders them. A Caption of Nothing leaves its placeholder empty.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format(Strings.Devices_SearchForDevicesWindow_Win32Disk_Description, Me.Index, Me.Caption)
    End Function
End Class

''' <summary>
''' In the WMI association, Antecedent refers to the drive and Dependent to the partition. Both are
''' stored as object path strings, not as typed objects.
''' </summary>
Public Class Win32DiskDriveToDiskPartition
    Public Property Antecedent As String
    Public Property Dependent As String
End Class

Public Class Win32DiskPartition
    Public Property BlockSize As UInt64
    Public Property Bootable As Boolean
    Public Property BootPartition As Boolean
    Public Property Caption As String
    Public Property Description As String
    Public Property DeviceID As String
    Public Property DiskIndex As UInt32
    Public Property HiddenSectors As UInt32
    Public Property Index As UInt32
    Public Property Name As String
    Public Property NumberOfBlocks As UInt64
    Public Property Size As UInt64
    Public Property StartingOffset As UInt64

    ''' <summary>
    ''' Caption is returned unchanged, so a partition whose Caption was never set displays as
    ''' Nothing rather than a fallback text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Caption
    End Function
End Class
End Namespace
