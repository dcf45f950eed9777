Imports System.Text.RegularExpressions

Namespace Devices
''' <summary>
''' One partition-to-logical-disk link from Win32_LogicalDiskToPartition: the byte range of the
''' partition the logical disk covers, and the DeviceIDs of both ends taken out of WMI's object paths
''' (Antecedent names the partition, Dependent the logical disk).
''' </summary>
Public Class Win32LogicalDiskToPartition
    Public Property EndingAddress As UInt64
    Public Property StartingAddress As UInt64
    ''' <summary>The logical disk's DeviceID, for example "C:".</summary>
    Public Property Logical As String
    ''' <summary>The partition's DeviceID, for example "Disk #0, Partition #1".</summary>
    Public Property Physical As String

    ''' <summary>
    ''' Takes the quoted DeviceID out of each WMI object path, for example
    ''' \\HOST\root\cimv2:Win32_LogicalDisk.DeviceID="C:" gives "C:". A path without one gives Nothing.
    ''' </summary>
    Public Sub ParseMappings(antecedent As String, dependent As String)
        Me.Physical = GetDeviceID(antecedent)
        Me.Logical = GetDeviceID(dependent)
    End Sub

    Private Shared Function GetDeviceID(objectPath As String) As String
        Dim m As Match = Regex.Match(If(objectPath, String.Empty), "DeviceID=""((?:[^""\\]|\\.)*)""")
        ' WMI escapes a backslash or quote inside the value with a backslash.
        Return If(m.Success, Regex.Replace(m.Groups(1).Value, "\\(.)", "$1"), Nothing)
    End Function
End Class
End Namespace
