' Queries WMI for disk drives, partitions and the associations between them, and copies each
' returned row into plain objects. Each method runs its own query and opens its searcher and
' result collection in a Using block, so both are released before the list returns. No state is
' kept between calls. GetPartitionMapping walks from each drive to its partitions and then to
' their logical disks through related objects. The other methods each return the flat rows of a
' single class, which callers can join through their index and reference fields.
Imports System.Management

Namespace Devices

  ''' <summary>
  ''' These classes work hand-in-hand with the information returned from WMI in order to map out both physical and logical
  ''' drives.
  ''' </summary>
  Public Class Win32Devices

    ''' <summary>
    ''' Returns a list of logical partitions that are mapped to a physical drive.
    ''' </summary>
    Public Shared Function GetPartitionMapping() As List(Of LogicalPhysicalMap)
      Dim results As New List(Of LogicalPhysicalMap)

      ' Given only a query string, the searcher uses the default scope, root\cimv2 on the local
      ' machine, which is the namespace the other methods name explicitly.
      Using searcher As New ManagementObjectSearcher("select * from Win32_DiskDrive"),
            drives As ManagementObjectCollection = searcher.Get()
        For Each disk As ManagementObject In drives
          ' GetRelated yields only the partitions associated with this disk, so the nested loops
          ' pair drives, partitions and logical disks without matching strings. For example, disk
          ' Index 0 holding C: and D: adds ("C:", 0) and ("D:", 0). A partition with no logical
          ' disk adds nothing, and so does a disk with no partitions.
          Using partitions As ManagementObjectCollection = disk.GetRelated("Win32_DiskPartition")
            For Each partition As ManagementObject In partitions
              Using logicalDisks As ManagementObjectCollection = partition.GetRelated("Win32_LogicalDisk")
                ' A logical disk related to partitions on more than one disk is reached once from
                ' each disk, so it gets one entry per physical drive.
                For Each logicalDisk As ManagementObject In logicalDisks
                  Dim map As New LogicalPhysicalMap()
                  map.Logical = CStr(logicalDisk.Item("Name"))
                  ' The index is read from the outer disk, not from the logical disk, so each
                  ' entry records the physical drive it was reached through.
                  map.Physical = CInt(disk("Index"))
                  results.Add(map)
                Next
              End Using
            Next
          End Using
        Next
      End Using

      ' When nothing matches, an empty list comes back, never Nothing.
      Return results
    End Function

    Public Shared Function GetDiskPartitions() As List(Of Win32DiskPartition)
      Dim results As New List(Of Win32DiskPartition)

      Dim result As Win32DiskPartition = Nothing
      Using searcher As New ManagementObjectSearcher("Root\CIMV2", "SELECT * FROM Win32_DiskPartition"),
            rows As ManagementObjectCollection = searcher.Get()

        For Each moMgmtObj As ManagementObject In rows
          ' A new object is needed for each row, because reusing the one declared above would fill
          ' the list with references to a single object holding the last row.
          result = New Win32DiskPartition()
          ' VB conversions turn a null WMI property into 0, False, or Nothing for strings, so a
          ' missing value looks the same as a real zero. Asking for a property name the class
          ' lacks throws instead.
          result.BlockSize = CULng(moMgmtObj("BlockSize"))
          result.Bootable = CBool(moMgmtObj("Bootable"))
          result.BootPartition = CBool(moMgmtObj("BootPartition"))
          result.Caption = CStr(moMgmtObj("Caption"))
          result.Description = CStr(moMgmtObj("Description"))
          result.DeviceID = CStr(moMgmtObj("DeviceID"))
          result.DiskIndex = CUInt(moMgmtObj("DiskIndex"))
          result.HiddenSectors = CUInt(moMgmtObj("HiddenSectors"))
          result.Index = CUInt(moMgmtObj("Index"))
          result.Name = CStr(moMgmtObj("Name"))
          result.NumberOfBlocks = CULng(moMgmtObj("NumberOfBlocks"))
          result.Size = CULng(moMgmtObj("Size"))
          result.StartingOffset = CULng(moMgmtObj("StartingOffset"))

          results.Add(result)
        Next
      End Using

      Return results
    End Function

    Public Shared Function GetDiskDriveToDiskPartition() As List(Of Win32DiskDriveToDiskPartition)
      Dim results As New List(Of Win32DiskDriveToDiskPartition)

      Dim result As Win32DiskDriveToDiskPartition = Nothing
      Using searcher As New ManagementObjectSearcher("Root\CIMV2", "SELECT * FROM Win32_DiskDriveToDiskPartition"),
            rows As ManagementObjectCollection = searcher.Get()

        For Each moMgmtObj As ManagementObject In rows
          result = New Win32DiskDriveToDiskPartition()
          ' Both references are stored verbatim as object path text. GetLogicalDiskToPartition, by
          ' contrast, passes its references to ParseMappings.
          result.Antecedent = CStr(moMgmtObj("Antecedent"))
          result.Dependent = CStr(moMgmtObj("Dependent"))

          results.Add(result)
        Next
      End Using

      Return results
    End Function

    Public Shared Function GetLogicalDiskToPartition() As List(Of Win32LogicalDiskToPartition)
      Dim results As New List(Of Win32LogicalDiskToPartition)

      Dim result As Win32LogicalDiskToPartition = Nothing
      Using searcher As New ManagementObjectSearcher("Root\CIMV2", "SELECT * FROM Win32_LogicalDiskToPartition"),
            rows As ManagementObjectCollection = searcher.Get()

        For Each moMgmtObj As ManagementObject In rows
          result = New Win32LogicalDiskToPartition()
          result.EndingAddress = CULng(moMgmtObj("EndingAddress"))
          result.StartingAddress = CULng(moMgmtObj("StartingAddress"))
          ' The addresses are set first, and then the text of both references is passed to
          ' ParseMappings on the same object before it is added to the list.
          result.ParseMappings(CStr(moMgmtObj("Antecedent")), CStr(moMgmtObj("Dependent")))

          results.Add(result)
        Next
      End Using

      Return results
    End Function

    Public Shared Function GetDiskDrives() As List(Of Win32DiskDrive)
      Dim results As New List(Of Win32DiskDrive)

      Dim result As Win32DiskDrive
      Using searcher As New ManagementObjectSearcher("Root\CIMV2", "SELECT * FROM Win32_DiskDrive"),
            rows As ManagementObjectCollection = searcher.Get()

        For Each moMgmtObj As ManagementObject In rows
          result = New Win32DiskDrive()
          ' Every numeric field here takes the null-to-zero conversion, so an Availability or
          ' StatusInfo of 0 may mean the drive did not report the property at all.
          result.Availability = CUShort(moMgmtObj("Availability"))
          result.BytesPerSector = CUInt(moMgmtObj("BytesPerSector"))
          ' DirectCast accepts only an actual UShort array or null, so a null array property stays
          ' Nothing rather than becoming an empty array.
          result.Capabilities = DirectCast(moMgmtObj("Capabilities"), UShort())
          result.CapabilityDescriptions = DirectCast(moMgmtObj("CapabilityDescriptions"), String())
          result.Caption = CStr(moMgmtObj("Caption"))
          result.CompressionMethod = CStr(moMgmtObj("CompressionMethod"))
          result.ConfigManagerErrorCode = CUInt(moMgmtObj("ConfigManagerErrorCode"))
          result.ConfigManagerUserConfig = CBool(moMgmtObj("ConfigManagerUserConfig"))
          result.CreationClassName = CStr(moMgmtObj("CreationClassName"))
          result.DefaultBlockSize = CULng(moMgmtObj("DefaultBlockSize"))
          result.Description = CStr(moMgmtObj("Description"))
          result.DeviceID = CStr(moMgmtObj("DeviceID"))
          result.ErrorCleared = CBool(moMgmtObj("ErrorCleared"))
          result.ErrorDescription = CStr(moMgmtObj("ErrorDescription"))
          result.FirmwareRevision = CStr(moMgmtObj("FirmwareRevision"))
          result.Index = CUInt(moMgmtObj("Index"))
          ' WMI gives a datetime as DMTF text, for example "20230115103000.000000+060"; a null one
          ' stays the default date.
          result.InstallDate = If(moMgmtObj("InstallDate") Is Nothing, Nothing, ManagementDateTimeConverter.ToDateTime(CStr(moMgmtObj("InstallDate"))))
          result.InterfaceType = CStr(moMgmtObj("InterfaceType"))
          result.LastErrorCode = CUInt(moMgmtObj("LastErrorCode"))
          result.Manufacturer = CStr(moMgmtObj("Manufacturer"))
          result.MaxBlockSize = CULng(moMgmtObj("MaxBlockSize"))
          result.MaxMediaSize = CULng(moMgmtObj("MaxMediaSize"))
          result.MediaLoaded = CBool(moMgmtObj("MediaLoaded"))
          result.MediaType = CStr(moMgmtObj("MediaType"))
          result.MinBlockSize = CULng(moMgmtObj("MinBlockSize"))
          result.Model = CStr(moMgmtObj("Model"))
          result.Name = CStr(moMgmtObj("Name"))
          result.NeedsCleaning = CBool(moMgmtObj("NeedsCleaning"))
          result.NumberOfMediaSupported = CUInt(moMgmtObj("NumberOfMediaSupported"))
          result.Partitions = CUInt(moMgmtObj("Partitions"))
          result.PNPDeviceID = CStr(moMgmtObj("PNPDeviceID"))
          result.PowerManagementCapabilities = DirectCast(moMgmtObj("PowerManagementCapabilities"), UShort())
          result.PowerManagementSupported = CBool(moMgmtObj("PowerManagementSupported"))
          result.SCSIBus = CUInt(moMgmtObj("SCSIBus"))
          result.SCSILogicalUnit = CUShort(moMgmtObj("SCSILogicalUnit"))
          result.SCSIPort = CUShort(moMgmtObj("SCSIPort"))
          result.SCSITargetId = CUShort(moMgmtObj("SCSITargetId"))
          result.SectorsPerTrack = CUInt(moMgmtObj("SectorsPerTrack"))
          result.SerialNumber = CStr(moMgmtObj("SerialNumber"))
          result.Signature = CUInt(moMgmtObj("Signature"))
          result.Size = CULng(moMgmtObj("Size"))
          result.Status = CStr(moMgmtObj("Status"))
          result.StatusInfo = CUShort(moMgmtObj("StatusInfo"))
          result.SystemCreationClassName = CStr(moMgmtObj("SystemCreationClassName"))
          result.SystemName = CStr(moMgmtObj("SystemName"))
          result.TotalCylinders = CULng(moMgmtObj("TotalCylinders"))
          result.TotalHeads = CUInt(moMgmtObj("TotalHeads"))
          result.TotalSectors = CULng(moMgmtObj("TotalSectors"))
          result.TotalTracks = CULng(moMgmtObj("TotalTracks"))
          result.TracksPerCylinder = CUInt(moMgmtObj("TracksPerCylinder"))
          ' Drives are added in the order WMI enumerates them, with no sorting by Index, so a
          ' drive's position in the list need not match its drive number.
          results.Add(result)
        Next
      End Using

      Return results
    End Function

  End Class

End Namespace
