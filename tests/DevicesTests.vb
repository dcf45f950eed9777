Imports Microsoft.Win32
Imports RENLAVO.Utilities.Devices

Public Class DevicesTests
    Private Const Dev0 As String = "\\.\PHYSICALDRIVE0"

    <Fact>
    Public Sub PhysicalDriveFromImageAndRegistry()
        ' A disk image named as the device stands in for it; Mono's registry for Windows'.
        File.WriteAllBytes(Dev0, New Byte(4095) {})
        Dim key = Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\disk\Enum")
        key.SetValue("0", "USBSTOR\Disk&Ven_Best_Buy&Prod_X\414243")
        Try
            Assert.Equal({"0"}, PhysicalDriveInfo.GetDrives().Select(Function(d) d.Name))
            Dim d0 As New PhysicalDriveInfo(Dev0)
            Assert.Equal(4096L, d0.TotalSize)
            Assert.Equal({"USB", "Best Buy", "ABC", "USBSTOR"}, {d0.InterfaceType, d0.Vendor, d0.SerialNumber, d0.PNPDeviceID})
            Assert.Equal(DriveType.Removable, d0.DriveType)
            Assert.True(d0.IsVirtual)
            Assert.False(d0.IsError)
            Assert.Equal(-1L, PhysicalDriveInfo.GetLength("\\.\PHYSICALDRIVE9"))
            Assert.True(New PhysicalDriveInfo("\\.\PHYSICALDRIVE9").IsError)
        Finally
            key.DeleteValue("0", False)
            File.Delete(Dev0)
        End Try
    End Sub

    <Fact>
    Public Sub LogicalDriveChecksAndDrives()
        Assert.Throws(Of ArgumentNullException)(Function() New LogicalDriveInfo(""))
        Assert.Null(Assert.Throws(Of ArgumentException)(Function() New LogicalDriveInfo("1:")).ParamName)
        ' "\\.\C:" passes the letter check; only DriveInfo (Mono knows no drive C) may refuse it.
        Dim ex = Record.Exception(Function() New LogicalDriveInfo("\\.\C:"))
        Assert.True(ex Is Nothing OrElse CType(ex, ArgumentException).ParamName = "driveName")
        Dim root = Path.GetPathRoot(Environment.CurrentDirectory)
        Assert.Contains(LogicalDriveInfo.GetDrives(), Function(d) d.ToString() = root AndAlso d.DeviceID = root(0) & ":\")
    End Sub

    <Fact>
    Public Sub Win32DevicesFromWmi()
        Environment.SetEnvironmentVariable("WMI_STANDIN_FILE", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Devices", "wmi.xml"))
        Dim disks = Win32Devices.GetDiskDrives()
        Assert.Equal({0UI, 1UI}, disks.Select(Function(d) d.Index))
        Assert.Equal({3US, 4US}, disks(0).Capabilities)
        Assert.Equal(500105249280UL, disks(0).Size)
        Assert.Equal(New DateTimeOffset(2023, 1, 15, 10, 30, 0, TimeSpan.FromHours(1)).LocalDateTime, disks(0).InstallDate)
        Assert.Equal("Disk 1: Acme X USB Device", disks(1).ToString())
        Dim parts = Win32Devices.GetDiskPartitions()
        Assert.Equal({"Disk #0, Partition #0", "Disk #0, Partition #1", "Disk #1, Partition #0"}, parts.Select(Function(p) p.DeviceID))
        Assert.Equal({0UI, 0UI, 1UI}, parts.Select(Function(p) p.DiskIndex))
        Assert.Equal(1048576UL, parts(0).StartingOffset)
        Dim links = Win32Devices.GetDiskDriveToDiskPartition()
        Assert.Equal(3, links.Count)
        Assert.EndsWith("PHYSICALDRIVE1""", links(2).Antecedent)
        Assert.EndsWith("Partition #0""", links(2).Dependent)
        Dim l2p = Win32Devices.GetLogicalDiskToPartition()
        Assert.Equal({"C:", "D:", "E:"}, l2p.Select(Function(x) x.Logical))
        Assert.Equal({"Disk #0, Partition #0", "Disk #0, Partition #1", "Disk #1, Partition #0"}, l2p.Select(Function(x) x.Physical))
        Assert.Equal({1048576UL, 104857599UL}, {l2p(0).StartingAddress, l2p(0).EndingAddress})
        Assert.Equal({"C:0", "D:0", "E:1"}, Win32Devices.GetPartitionMapping().Select(Function(m) m.Logical & m.Physical))
    End Sub
End Class
